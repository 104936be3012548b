'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
Partial Public Class JalriNoLocalization

    Public Shared ReadOnly Property ScanLabels() As String
        Get
            Return ResourceManager.GetString("ScanLabels", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ScanMaterialOrder() As String
        Get
            Return ResourceManager.GetString("ScanMaterialOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ScanMOO() As String
        Get
            Return ResourceManager.GetString("ScanMOO", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Scanned() As String
        Get
            Return ResourceManager.GetString("Scanned", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ScannedCorrectly() As String
        Get
            Return ResourceManager.GetString("ScannedCorrectly", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ScanningBy() As String
        Get
            Return ResourceManager.GetString("ScanningBy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Schedule() As String
        Get
            Return ResourceManager.GetString("Schedule", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ScientificName() As String
        Get
            Return ResourceManager.GetString("ScientificName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Search() As String
        Get
            Return ResourceManager.GetString("Search", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SearchBy() As String
        Get
            Return ResourceManager.GetString("SearchBy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SearchById() As String
        Get
            Return ResourceManager.GetString("SearchById", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SearchByOrderPONumberCreatedByCarriersCustomers() As String
        Get
            Return ResourceManager.GetString("SearchByOrderPONumberCreatedByCarriersCustomers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SearchHardgoods() As String
        Get
            Return ResourceManager.GetString("SearchHardgoods", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SearchOrderLines() As String
        Get
            Return ResourceManager.GetString("SearchOrderLines", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SearchOrderShipmentLines() As String
        Get
            Return ResourceManager.GetString("SearchOrderShipmentLines", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SearchText() As String
        Get
            Return ResourceManager.GetString("SearchText", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SearchTextMustHaveAValue() As String
        Get
            Return ResourceManager.GetString("SearchTextMustHaveAValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Season() As String
        Get
            Return ResourceManager.GetString("Season", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Season1() As String
        Get
            Return ResourceManager.GetString("Season1", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SeasonandColorsHaveBeenSavedSuccessfully() As String
        Get
            Return ResourceManager.GetString("SeasonandColorsHaveBeenSavedSuccessfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SeasonBeenSavedSuccesfully() As String
        Get
            Return ResourceManager.GetString("SeasonBeenSavedSuccesfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Seasons() As String
        Get
            Return ResourceManager.GetString("Seasons", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SeasonsAndHolidays() As String
        Get
            Return ResourceManager.GetString("SeasonsAndHolidays", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SecondaryFlower() As String
        Get
            Return ResourceManager.GetString("SecondaryFlower", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SecondLanguage() As String
        Get
            Return ResourceManager.GetString("SecondLanguage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Section() As String
        Get
            Return ResourceManager.GetString("Section", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SectionPlans() As String
        Get
            Return ResourceManager.GetString("SectionPlans", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Security() As String
        Get
            Return ResourceManager.GetString("Security", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SeedVariety() As String
        Get
            Return ResourceManager.GetString("SeedVariety", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SeeSumary() As String
        Get
            Return ResourceManager.GetString("SeeSumary", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SeeYouSoon() As String
        Get
            Return ResourceManager.GetString("SeeYouSoon", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelecItemsApplyAction() As String
        Get
            Return ResourceManager.GetString("SelecItemsApplyAction", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Select_() As String
        Get
            Return ResourceManager.GetString("Select_", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Select_Present_Continuous() As String
        Get
            Return ResourceManager.GetString("Select_Present_Continuous", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectAction() As String
        Get
            Return ResourceManager.GetString("SelectAction", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property selectAllText() As String
        Get
            Return ResourceManager.GetString("selectAllText", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectAtLeastOneCategory() As String
        Get
            Return ResourceManager.GetString("SelectAtLeastOneCategory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectAtLeastOneOrder() As String
        Get
            Return ResourceManager.GetString("SelectAtLeastOneOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectAtLeastOneValidOrder() As String
        Get
            Return ResourceManager.GetString("SelectAtLeastOneValidOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectBox() As String
        Get
            Return ResourceManager.GetString("SelectBox", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectCompany() As String
        Get
            Return ResourceManager.GetString("SelectCompany", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectCustomer() As String
        Get
            Return ResourceManager.GetString("SelectCustomer", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectCustomers() As String
        Get
            Return ResourceManager.GetString("SelectCustomers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectDisease() As String
        Get
            Return ResourceManager.GetString("SelectDisease", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Selected() As String
        Get
            Return ResourceManager.GetString("Selected", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Selected_Plural_Male() As String
        Get
            Return ResourceManager.GetString("Selected_Plural_Male", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectedBedsAlreadyAssigned() As String
        Get
            Return ResourceManager.GetString("SelectedBedsAlreadyAssigned", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectedFiltersReturnedNoResults() As String
        Get
            Return ResourceManager.GetString("SelectedFiltersReturnedNoResults", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectedImporters() As String
        Get
            Return ResourceManager.GetString("SelectedImporters", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectedInterval() As String
        Get
            Return ResourceManager.GetString("SelectedInterval", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectedItems() As String
        Get
            Return ResourceManager.GetString("SelectedItems", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectedLinesWillBeDeleted() As String
        Get
            Return ResourceManager.GetString("SelectedLinesWillBeDeleted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property selecteds() As String
        Get
            Return ResourceManager.GetString("selecteds", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectedWeeks() As String
        Get
            Return ResourceManager.GetString("SelectedWeeks", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectFilterColor() As String
        Get
            Return ResourceManager.GetString("SelectFilterColor", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectFinalCustomer() As String
        Get
            Return ResourceManager.GetString("SelectFinalCustomer", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectFinalCustomerSubGroup() As String
        Get
            Return ResourceManager.GetString("SelectFinalCustomerSubGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectFlower() As String
        Get
            Return ResourceManager.GetString("SelectFlower", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectGrower() As String
        Get
            Return ResourceManager.GetString("SelectGrower", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectImg() As String
        Get
            Return ResourceManager.GetString("SelectImg", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectInspectedType() As String
        Get
            Return ResourceManager.GetString("SelectInspectedType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Selection() As String
        Get
            Return ResourceManager.GetString("Selection", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectManufacturingCenter() As String
        Get
            Return ResourceManager.GetString("SelectManufacturingCenter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectOption() As String
        Get
            Return ResourceManager.GetString("SelectOption", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectOrder() As String
        Get
            Return ResourceManager.GetString("SelectOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectPrinter() As String
        Get
            Return ResourceManager.GetString("SelectPrinter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectPrintingMode() As String
        Get
            Return ResourceManager.GetString("SelectPrintingMode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectRange() As String
        Get
            Return ResourceManager.GetString("SelectRange", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectReason() As String
        Get
            Return ResourceManager.GetString("SelectReason", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectReferenceDate() As String
        Get
            Return ResourceManager.GetString("SelectReferenceDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectTable() As String
        Get
            Return ResourceManager.GetString("SelectTable", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectTheStorageZone() As String
        Get
            Return ResourceManager.GetString("SelectTheStorageZone", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectTimeFrecuency() As String
        Get
            Return ResourceManager.GetString("SelectTimeFrecuency", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectTypePayment() As String
        Get
            Return ResourceManager.GetString("SelectTypePayment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectVendor() As String
        Get
            Return ResourceManager.GetString("SelectVendor", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectWeek() As String
        Get
            Return ResourceManager.GetString("SelectWeek", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectZone() As String
        Get
            Return ResourceManager.GetString("SelectZone", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SellUnit() As String
        Get
            Return ResourceManager.GetString("SellUnit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Send() As String
        Get
            Return ResourceManager.GetString("Send", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Send_Email() As String
        Get
            Return ResourceManager.GetString("Send_Email", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sendbtn() As String
        Get
            Return ResourceManager.GetString("Sendbtn", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SendFinalShipmentInformation() As String
        Get
            Return ResourceManager.GetString("SendFinalShipmentInformation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SendRequestsAndProposals() As String
        Get
            Return ResourceManager.GetString("SendRequestsAndProposals", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SendToProduction() As String
        Get
            Return ResourceManager.GetString("SendToProduction", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Seq() As String
        Get
            Return ResourceManager.GetString("Seq", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SequenceNro() As String
        Get
            Return ResourceManager.GetString("SequenceNro", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Serial() As String
        Get
            Return ResourceManager.GetString("Serial", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Serialized() As String
        Get
            Return ResourceManager.GetString("Serialized", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SerialLabel() As String
        Get
            Return ResourceManager.GetString("SerialLabel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SerialNumber() As String
        Get
            Return ResourceManager.GetString("SerialNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Serials() As String
        Get
            Return ResourceManager.GetString("Serials", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ServiceAmount() As String
        Get
            Return ResourceManager.GetString("ServiceAmount", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ServiceCategories() As String
        Get
            Return ResourceManager.GetString("ServiceCategories", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ServiceCategoryCustomProperties() As String
        Get
            Return ResourceManager.GetString("ServiceCategoryCustomProperties", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SessionNoUseBackwardArrow() As String
        Get
            Return ResourceManager.GetString("SessionNoUseBackwardArrow", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SetAdditionalDate() As String
        Get
            Return ResourceManager.GetString("SetAdditionalDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SetCustomerFirst() As String
        Get
            Return ResourceManager.GetString("SetCustomerFirst", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SetDate() As String
        Get
            Return ResourceManager.GetString("SetDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SetDueDateFirst() As String
        Get
            Return ResourceManager.GetString("SetDueDateFirst", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Settings() As String
        Get
            Return ResourceManager.GetString("Settings", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SettingsInventory() As String
        Get
            Return ResourceManager.GetString("SettingsInventory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SettingsTables() As String
        Get
            Return ResourceManager.GetString("SettingsTables", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SetValueOfDaysToCalculate() As String
        Get
            Return ResourceManager.GetString("SetValueOfDaysToCalculate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SeverityGrades() As String
        Get
            Return ResourceManager.GetString("SeverityGrades", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sex() As String
        Get
            Return ResourceManager.GetString("Sex", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Shape() As String
        Get
            Return ResourceManager.GetString("Shape", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sheet() As String
        Get
            Return ResourceManager.GetString("Sheet", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Ship() As String
        Get
            Return ResourceManager.GetString("Ship", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipCode() As String
        Get
            Return ResourceManager.GetString("ShipCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipDate() As String
        Get
            Return ResourceManager.GetString("ShipDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipDateRequired() As String
        Get
            Return ResourceManager.GetString("ShipDateRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipDueDay() As String
        Get
            Return ResourceManager.GetString("ShipDueDay", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Shipment() As String
        Get
            Return ResourceManager.GetString("Shipment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipmentCode() As String
        Get
            Return ResourceManager.GetString("ShipmentCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipmentDateRequired() As String
        Get
            Return ResourceManager.GetString("ShipmentDateRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipmentDocument() As String
        Get
            Return ResourceManager.GetString("ShipmentDocument", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipmentFile() As String
        Get
            Return ResourceManager.GetString("ShipmentFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipmentLabel() As String
        Get
            Return ResourceManager.GetString("ShipmentLabel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipmentMaxDays() As String
        Get
            Return ResourceManager.GetString("ShipmentMaxDays", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipmentMinDays() As String
        Get
            Return ResourceManager.GetString("ShipmentMinDays", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipmentNameRequired() As String
        Get
            Return ResourceManager.GetString("ShipmentNameRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipmentNameWithStatusActiveExistsToDate() As String
        Get
            Return ResourceManager.GetString("ShipmentNameWithStatusActiveExistsToDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipmentOrder() As String
        Get
            Return ResourceManager.GetString("ShipmentOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Shipping() As String
        Get
            Return ResourceManager.GetString("Shipping", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShippingAddress() As String
        Get
            Return ResourceManager.GetString("ShippingAddress", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShippingDate() As String
        Get
            Return ResourceManager.GetString("ShippingDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShippingLabels() As String
        Get
            Return ResourceManager.GetString("ShippingLabels", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShippingLabelType() As String
        Get
            Return ResourceManager.GetString("ShippingLabelType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShippingMode() As String
        Get
            Return ResourceManager.GetString("ShippingMode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShippingOrders() As String
        Get
            Return ResourceManager.GetString("ShippingOrders", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Ships() As String
        Get
            Return ResourceManager.GetString("Ships", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipTo() As String
        Get
            Return ResourceManager.GetString("ShipTo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipToCity() As String
        Get
            Return ResourceManager.GetString("ShipToCity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipToState() As String
        Get
            Return ResourceManager.GetString("ShipToState", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShipToZipCode() As String
        Get
            Return ResourceManager.GetString("ShipToZipCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShortCycle() As String
        Get
            Return ResourceManager.GetString("ShortCycle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShortDateOut() As String
        Get
            Return ResourceManager.GetString("ShortDateOut", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Show() As String
        Get
            Return ResourceManager.GetString("Show", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShowBoxIdsBoxesTraking() As String
        Get
            Return ResourceManager.GetString("ShowBoxIdsBoxesTraking", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShowLinesBoxes0() As String
        Get
            Return ResourceManager.GetString("ShowLinesBoxes0", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Shrink() As String
        Get
            Return ResourceManager.GetString("Shrink", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Side() As String
        Get
            Return ResourceManager.GetString("Side", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sides() As String
        Get
            Return ResourceManager.GetString("Sides", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sides_ships() As String
        Get
            Return ResourceManager.GetString("Sides_ships", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SignIn() As String
        Get
            Return ResourceManager.GetString("SignIn", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SimilarFlowerTypesareAlreadyCreated() As String
        Get
            Return ResourceManager.GetString("SimilarFlowerTypesareAlreadyCreated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sites() As String
        Get
            Return ResourceManager.GetString("Sites", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Size() As String
        Get
            Return ResourceManager.GetString("Size", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SizeAndBedsPlans() As String
        Get
            Return ResourceManager.GetString("SizeAndBedsPlans", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sleeve() As String
        Get
            Return ResourceManager.GetString("Sleeve", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sleeves() As String
        Get
            Return ResourceManager.GetString("Sleeves", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SleeveType() As String
        Get
            Return ResourceManager.GetString("SleeveType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Slot() As String
        Get
            Return ResourceManager.GetString("Slot", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SO() As String
        Get
            Return ResourceManager.GetString("SO", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SocialSecurity() As String
        Get
            Return ResourceManager.GetString("SocialSecurity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SocialSecurityExist() As String
        Get
            Return ResourceManager.GetString("SocialSecurityExist", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sold() As String
        Get
            Return ResourceManager.GetString("Sold", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Solid() As String
        Get
            Return ResourceManager.GetString("Solid", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SomeBedsCannotBeDeleted() As String
        Get
            Return ResourceManager.GetString("SomeBedsCannotBeDeleted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SomeOrdersAreBlocked() As String
        Get
            Return ResourceManager.GetString("SomeOrdersAreBlocked", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SomeShipsCannotBeDeletedAsTheyHaveRelatedBeds() As String
        Get
            Return ResourceManager.GetString("SomeShipsCannotBeDeletedAsTheyHaveRelatedBeds", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SomeShipSidesCannotBeDeletedAsTheyHaveRelatedBeds() As String
        Get
            Return ResourceManager.GetString("SomeShipSidesCannotBeDeletedAsTheyHaveRelatedBeds", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sorry_an_error_has_occured_Requested_page_not_found() As String
        Get
            Return ResourceManager.GetString("Sorry_an_error_has_occured_Requested_page_not_found", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SortBy() As String
        Get
            Return ResourceManager.GetString("SortBy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SortColumns() As String
        Get
            Return ResourceManager.GetString("SortColumns", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Source() As String
        Get
            Return ResourceManager.GetString("Source", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Spanish() As String
        Get
            Return ResourceManager.GetString("Spanish", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SpecialHardgoods() As String
        Get
            Return ResourceManager.GetString("SpecialHardgoods", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SpecialPermissions() As String
        Get
            Return ResourceManager.GetString("SpecialPermissions", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SpecialSkillsAndTraining() As String
        Get
            Return ResourceManager.GetString("SpecialSkillsAndTraining", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SpeciesName() As String
        Get
            Return ResourceManager.GetString("SpeciesName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Specific() As String
        Get
            Return ResourceManager.GetString("Specific", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Specifications() As String
        Get
            Return ResourceManager.GetString("Specifications", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SpecificationsSavedSuccessfully() As String
        Get
            Return ResourceManager.GetString("SpecificationsSavedSuccessfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SpecificBox() As String
        Get
            Return ResourceManager.GetString("SpecificBox", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SpecificHardgood() As String
        Get
            Return ResourceManager.GetString("SpecificHardgood", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SpecifyFilterValue() As String
        Get
            Return ResourceManager.GetString("SpecifyFilterValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Specs() As String
        Get
            Return ResourceManager.GetString("Specs", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Split() As String
        Get
            Return ResourceManager.GetString("Split", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SpouseName() As String
        Get
            Return ResourceManager.GetString("SpouseName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SquareMeterArea() As String
        Get
            Return ResourceManager.GetString("SquareMeterArea", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Standard() As String
        Get
            Return ResourceManager.GetString("Standard", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StandardCodes() As String
        Get
            Return ResourceManager.GetString("StandardCodes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StandardQuantity() As String
        Get
            Return ResourceManager.GetString("StandardQuantity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StandingOrder() As String
        Get
            Return ResourceManager.GetString("StandingOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Start() As String
        Get
            Return ResourceManager.GetString("Start", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StartDate() As String
        Get
            Return ResourceManager.GetString("StartDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StartDateIsRequired() As String
        Get
            Return ResourceManager.GetString("StartDateIsRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StartTime() As String
        Get
            Return ResourceManager.GetString("StartTime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StartTime_() As String
        Get
            Return ResourceManager.GetString("StartTime_", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StartTimeCannotBeGreaterThanFinishTime() As String
        Get
            Return ResourceManager.GetString("StartTimeCannotBeGreaterThanFinishTime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StartTimeIsRequired() As String
        Get
            Return ResourceManager.GetString("StartTimeIsRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property State() As String
        Get
            Return ResourceManager.GetString("State", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StateCode() As String
        Get
            Return ResourceManager.GetString("StateCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property States() As String
        Get
            Return ResourceManager.GetString("States", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Status() As String
        Get
            Return ResourceManager.GetString("Status", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StatusDate() As String
        Get
            Return ResourceManager.GetString("StatusDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StatusSelect() As String
        Get
            Return ResourceManager.GetString("StatusSelect", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StatusSingle() As String
        Get
            Return ResourceManager.GetString("StatusSingle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StBox() As String
        Get
            Return ResourceManager.GetString("StBox", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Stem() As String
        Get
            Return ResourceManager.GetString("Stem", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StemPrice() As String
        Get
            Return ResourceManager.GetString("StemPrice", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Stems() As String
        Get
            Return ResourceManager.GetString("Stems", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Stems_Hour_Man() As String
        Get
            Return ResourceManager.GetString("Stems_Hour_Man", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Stems_Roses() As String
        Get
            Return ResourceManager.GetString("Stems_Roses", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Stems_Sale() As String
        Get
            Return ResourceManager.GetString("Stems_Sale", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StemsBoxe() As String
        Get
            Return ResourceManager.GetString("StemsBoxe", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StemsFlowerComposition() As String
        Get
            Return ResourceManager.GetString("StemsFlowerComposition", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StemsLoaded() As String
        Get
            Return ResourceManager.GetString("StemsLoaded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StemsPerBunch() As String
        Get
            Return ResourceManager.GetString("StemsPerBunch", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StemsPerBunche() As String
        Get
            Return ResourceManager.GetString("StemsPerBunche", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StemsPiece() As String
        Get
            Return ResourceManager.GetString("StemsPiece", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StemsRequired() As String
        Get
            Return ResourceManager.GetString("StemsRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StemsRequiredPMG() As String
        Get
            Return ResourceManager.GetString("StemsRequiredPMG", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StemsReturn() As String
        Get
            Return ResourceManager.GetString("StemsReturn", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StemsReturned() As String
        Get
            Return ResourceManager.GetString("StemsReturned", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StemsToClassify() As String
        Get
            Return ResourceManager.GetString("StemsToClassify", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Storage() As String
        Get
            Return ResourceManager.GetString("Storage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StorageCode() As String
        Get
            Return ResourceManager.GetString("StorageCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StorageDays() As String
        Get
            Return ResourceManager.GetString("StorageDays", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StorageType() As String
        Get
            Return ResourceManager.GetString("StorageType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StorageZone() As String
        Get
            Return ResourceManager.GetString("StorageZone", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StorageZones() As String
        Get
            Return ResourceManager.GetString("StorageZones", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Store() As String
        Get
            Return ResourceManager.GetString("Store", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StoreDoesNotHaveStoreNumber() As String
        Get
            Return ResourceManager.GetString("StoreDoesNotHaveStoreNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StoreNumberAlreadyExists() As String
        Get
            Return ResourceManager.GetString("StoreNumberAlreadyExists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StoreShipmentDocument() As String
        Get
            Return ResourceManager.GetString("StoreShipmentDocument", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Street() As String
        Get
            Return ResourceManager.GetString("Street", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property strNotFoundPmgOrHistoryBunch() As String
        Get
            Return ResourceManager.GetString("strNotFoundPmgOrHistoryBunch", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StudyLevel() As String
        Get
            Return ResourceManager.GetString("StudyLevel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StUnit() As String
        Get
            Return ResourceManager.GetString("StUnit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SubCategory() As String
        Get
            Return ResourceManager.GetString("SubCategory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SubSample() As String
        Get
            Return ResourceManager.GetString("SubSample", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SubSampleType() As String
        Get
            Return ResourceManager.GetString("SubSampleType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Substitute() As String
        Get
            Return ResourceManager.GetString("Substitute", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Substitute1() As String
        Get
            Return ResourceManager.GetString("Substitute1", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SubstituteAsCombo() As String
        Get
            Return ResourceManager.GetString("SubstituteAsCombo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Substituted() As String
        Get
            Return ResourceManager.GetString("Substituted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Substitution() As String
        Get
            Return ResourceManager.GetString("Substitution", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SubstitutionOrRestrictionParameters() As String
        Get
            Return ResourceManager.GetString("SubstitutionOrRestrictionParameters", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SubstitutionsAllowed() As String
        Get
            Return ResourceManager.GetString("SubstitutionsAllowed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Subtotal() As String
        Get
            Return ResourceManager.GetString("Subtotal", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Successful_Female() As String
        Get
            Return ResourceManager.GetString("Successful_Female", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Successful_Male() As String
        Get
            Return ResourceManager.GetString("Successful_Male", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Suggested() As String
        Get
            Return ResourceManager.GetString("Suggested", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SuggestedCost() As String
        Get
            Return ResourceManager.GetString("SuggestedCost", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SuggestedFlight() As String
        Get
            Return ResourceManager.GetString("SuggestedFlight", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sum() As String
        Get
            Return ResourceManager.GetString("Sum", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Summary() As String
        Get
            Return ResourceManager.GetString("Summary", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SummaryBoxes() As String
        Get
            Return ResourceManager.GetString("SummaryBoxes", resourceCulture)
        End Get
    End Property

End Class
