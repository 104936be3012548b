Option Strict On
Option Explicit On

Imports System

Partial Public Class JalriNoLocalization

    Public Shared ReadOnly Property ClickToSeeJalreRiaProductDetail() As String
        Get
            Return ResourceManager.GetString("ClickToSeeJalreRiaProductDetail", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ClickToSeeProductRecipe() As String
        Get
            Return ResourceManager.GetString("ClickToSeeProductRecipe", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Close() As String
        Get
            Return ResourceManager.GetString("Close", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Closed() As String
        Get
            Return ResourceManager.GetString("Closed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ClosePO() As String
        Get
            Return ResourceManager.GetString("ClosePO", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CloseShipment() As String
        Get
            Return ResourceManager.GetString("CloseShipment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Code() As String
        Get
            Return ResourceManager.GetString("Code", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Code4Com() As String
        Get
            Return ResourceManager.GetString("Code4Com", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CodeFieldRequired() As String
        Get
            Return ResourceManager.GetString("CodeFieldRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CodeIsAlreadyUsed() As String
        Get
            Return ResourceManager.GetString("CodeIsAlreadyUsed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Codes() As String
        Get
            Return ResourceManager.GetString("Codes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CodType() As String
        Get
            Return ResourceManager.GetString("CodType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Colaborator() As String
        Get
            Return ResourceManager.GetString("Colaborator", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Collapse() As String
        Get
            Return ResourceManager.GetString("Collapse", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Collapsed() As String
        Get
            Return ResourceManager.GetString("Collapsed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Collection() As String
        Get
            Return ResourceManager.GetString("Collection", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property College() As String
        Get
            Return ResourceManager.GetString("College", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Color() As String
        Get
            Return ResourceManager.GetString("Color", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColorAlreadyExists() As String
        Get
            Return ResourceManager.GetString("ColorAlreadyExists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColorCode() As String
        Get
            Return ResourceManager.GetString("ColorCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColorGroup() As String
        Get
            Return ResourceManager.GetString("ColorGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColorRose() As String
        Get
            Return ResourceManager.GetString("ColorRose", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Colors() As String
        Get
            Return ResourceManager.GetString("Colors", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColumnNoFound() As String
        Get
            Return ResourceManager.GetString("ColumnNoFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Columns() As String
        Get
            Return ResourceManager.GetString("Columns", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColumnsToShow() As String
        Get
            Return ResourceManager.GetString("ColumnsToShow", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ComboOrderedProducts() As String
        Get
            Return ResourceManager.GetString("ComboOrderedProducts", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Command() As String
        Get
            Return ResourceManager.GetString("Command", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Comment() As String
        Get
            Return ResourceManager.GetString("Comment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Comments() As String
        Get
            Return ResourceManager.GetString("Comments", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Commercial() As String
        Get
            Return ResourceManager.GetString("Commercial", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CommercialFlowers() As String
        Get
            Return ResourceManager.GetString("CommercialFlowers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CommercialUnit() As String
        Get
            Return ResourceManager.GetString("CommercialUnit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Companies() As String
        Get
            Return ResourceManager.GetString("Companies", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Company() As String
        Get
            Return ResourceManager.GetString("Company", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ComparativeNominalRealRecipe() As String
        Get
            Return ResourceManager.GetString("ComparativeNominalRealRecipe", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Compare() As String
        Get
            Return ResourceManager.GetString("Compare", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CompareProducts() As String
        Get
            Return ResourceManager.GetString("CompareProducts", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Components() As String
        Get
            Return ResourceManager.GetString("Components", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Composition() As String
        Get
            Return ResourceManager.GetString("Composition", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Condition() As String
        Get
            Return ResourceManager.GetString("Condition", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property configuration() As String
        Get
            Return ResourceManager.GetString("configuration", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Confirm_BoxesAdjustments() As String
        Get
            Return ResourceManager.GetString("Confirm_BoxesAdjustments", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfirmAcceptUnits() As String
        Get
            Return ResourceManager.GetString("ConfirmAcceptUnits", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Confirmation() As String
        Get
            Return ResourceManager.GetString("Confirmation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfirmationDate() As String
        Get
            Return ResourceManager.GetString("ConfirmationDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfirmCancelInventoryEntry() As String
        Get
            Return ResourceManager.GetString("ConfirmCancelInventoryEntry", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfirmCancelInventoryOutput() As String
        Get
            Return ResourceManager.GetString("ConfirmCancelInventoryOutput", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfirmCreateLabelInAllStorage() As String
        Get
            Return ResourceManager.GetString("ConfirmCreateLabelInAllStorage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Confirmed() As String
        Get
            Return ResourceManager.GetString("Confirmed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfirmedBy() As String
        Get
            Return ResourceManager.GetString("ConfirmedBy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfirmedParts() As String
        Get
            Return ResourceManager.GetString("ConfirmedParts", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfirmFinishInventory() As String
        Get
            Return ResourceManager.GetString("ConfirmFinishInventory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfirmPassword() As String
        Get
            Return ResourceManager.GetString("ConfirmPassword", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfirmSaveAssigment() As String
        Get
            Return ResourceManager.GetString("ConfirmSaveAssigment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfirmToDeleteItem() As String
        Get
            Return ResourceManager.GetString("ConfirmToDeleteItem", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfirmToDeleteRecord() As String
        Get
            Return ResourceManager.GetString("ConfirmToDeleteRecord", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConsecutiveNumber() As String
        Get
            Return ResourceManager.GetString("ConsecutiveNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConsolidationPoint() As String
        Get
            Return ResourceManager.GetString("ConsolidationPoint", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConstructionDate() As String
        Get
            Return ResourceManager.GetString("ConstructionDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Consult() As String
        Get
            Return ResourceManager.GetString("Consult", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConsumerBunch() As String
        Get
            Return ResourceManager.GetString("ConsumerBunch", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Contact() As String
        Get
            Return ResourceManager.GetString("Contact", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ContactInformation() As String
        Get
            Return ResourceManager.GetString("ContactInformation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ContactPerson() As String
        Get
            Return ResourceManager.GetString("ContactPerson", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Contacts() As String
        Get
            Return ResourceManager.GetString("Contacts", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ContactsDefinition() As String
        Get
            Return ResourceManager.GetString("ContactsDefinition", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ContactsInformation() As String
        Get
            Return ResourceManager.GetString("ContactsInformation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ContainsSingleQuote() As String
        Get
            Return ResourceManager.GetString("ContainsSingleQuote", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Content() As String
        Get
            Return ResourceManager.GetString("Content", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ContinuePMC() As String
        Get
            Return ResourceManager.GetString("ContinuePMC", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ContinuePMG() As String
        Get
            Return ResourceManager.GetString("ContinuePMG", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Contribution() As String
        Get
            Return ResourceManager.GetString("Contribution", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ContributionType() As String
        Get
            Return ResourceManager.GetString("ContributionType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConveniousFee() As String
        Get
            Return ResourceManager.GetString("ConveniousFee", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Convert() As String
        Get
            Return ResourceManager.GetString("Convert", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Converting() As String
        Get
            Return ResourceManager.GetString("Converting", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Cooler() As String
        Get
            Return ResourceManager.GetString("Cooler", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Copies() As String
        Get
            Return ResourceManager.GetString("Copies", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Copy() As String
        Get
            Return ResourceManager.GetString("Copy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CopyCostSuggested() As String
        Get
            Return ResourceManager.GetString("CopyCostSuggested", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Cost() As String
        Get
            Return ResourceManager.GetString("Cost", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CostAnalisys() As String
        Get
            Return ResourceManager.GetString("CostAnalisys", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CostCenter() As String
        Get
            Return ResourceManager.GetString("CostCenter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Costing() As String
        Get
            Return ResourceManager.GetString("Costing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CostPerUnit() As String
        Get
            Return ResourceManager.GetString("CostPerUnit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CostUnit() As String
        Get
            Return ResourceManager.GetString("CostUnit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CostUnitRequired() As String
        Get
            Return ResourceManager.GetString("CostUnitRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CouldNotBeMoved() As String
        Get
            Return ResourceManager.GetString("CouldNotBeMoved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CouldNotBeStarted() As String
        Get
            Return ResourceManager.GetString("CouldNotBeStarted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CounterProposalDate() As String
        Get
            Return ResourceManager.GetString("CounterProposalDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Country() As String
        Get
            Return ResourceManager.GetString("Country", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CountryCode() As String
        Get
            Return ResourceManager.GetString("CountryCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CountryOfOrigin() As String
        Get
            Return ResourceManager.GetString("CountryOfOrigin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Create() As String
        Get
            Return ResourceManager.GetString("Create", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreateBreak() As String
        Get
            Return ResourceManager.GetString("CreateBreak", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Created() As String
        Get
            Return ResourceManager.GetString("Created", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreatedBy() As String
        Get
            Return ResourceManager.GetString("CreatedBy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreateInstances() As String
        Get
            Return ResourceManager.GetString("CreateInstances", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreatePalletAtScanning() As String
        Get
            Return ResourceManager.GetString("CreatePalletAtScanning", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreatePDFOrder() As String
        Get
            Return ResourceManager.GetString("CreatePDFOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreateRealShipmentFile() As String
        Get
            Return ResourceManager.GetString("CreateRealShipmentFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreateRemissionDoc() As String
        Get
            Return ResourceManager.GetString("CreateRemissionDoc", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreateShipmentFile() As String
        Get
            Return ResourceManager.GetString("CreateShipmentFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Creation() As String
        Get
            Return ResourceManager.GetString("Creation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreationUser() As String
        Get
            Return ResourceManager.GetString("CreationUser", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreditApplication() As String
        Get
            Return ResourceManager.GetString("CreditApplication", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreditCards() As String
        Get
            Return ResourceManager.GetString("CreditCards", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreditInfo() As String
        Get
            Return ResourceManager.GetString("CreditInfo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreditLimit() As String
        Get
            Return ResourceManager.GetString("CreditLimit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreditReferences() As String
        Get
            Return ResourceManager.GetString("CreditReferences", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Credits() As String
        Get
            Return ResourceManager.GetString("Credits", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Critical() As String
        Get
            Return ResourceManager.GetString("Critical", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Add_Category() As String
        Get
            Return ResourceManager.GetString("CRP_Add_Category", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_AddNew_Rule() As String
        Get
            Return ResourceManager.GetString("CRP_AddNew_Rule", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_AssignationFail() As String
        Get
            Return ResourceManager.GetString("CRP_AssignationFail", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_AssignationSucess() As String
        Get
            Return ResourceManager.GetString("CRP_AssignationSucess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Assignment() As String
        Get
            Return ResourceManager.GetString("CRP_Assignment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_BoxesAssigned() As String
        Get
            Return ResourceManager.GetString("CRP_BoxesAssigned", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_BoxesNotAssigned() As String
        Get
            Return ResourceManager.GetString("CRP_BoxesNotAssigned", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_BoxHour() As String
        Get
            Return ResourceManager.GetString("CRP_BoxHour", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Calculate() As String
        Get
            Return ResourceManager.GetString("CRP_Calculate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Capacity_Title() As String
        Get
            Return ResourceManager.GetString("CRP_Capacity_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_CategoriesSelected() As String
        Get
            Return ResourceManager.GetString("CRP_CategoriesSelected", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Category() As String
        Get
            Return ResourceManager.GetString("CRP_Category", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Code_Selected() As String
        Get
            Return ResourceManager.GetString("CRP_Code_Selected", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Confirm_DeleteRule() As String
        Get
            Return ResourceManager.GetString("CRP_Confirm_DeleteRule", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Confirm_DiscardChanges() As String
        Get
            Return ResourceManager.GetString("CRP_Confirm_DiscardChanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_ConfirmAssign() As String
        Get
            Return ResourceManager.GetString("CRP_ConfirmAssign", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_ConfirmLeavePage() As String
        Get
            Return ResourceManager.GetString("CRP_ConfirmLeavePage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_ConfirmOverlap() As String
        Get
            Return ResourceManager.GetString("CRP_ConfirmOverlap", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_ConfirmOverrideAssign() As String
        Get
            Return ResourceManager.GetString("CRP_ConfirmOverrideAssign", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_ConfirmUnassign() As String
        Get
            Return ResourceManager.GetString("CRP_ConfirmUnassign", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_CustomerGroup() As String
        Get
            Return ResourceManager.GetString("CRP_CustomerGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_DataToAssignIsRequired() As String
        Get
            Return ResourceManager.GetString("CRP_DataToAssignIsRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_DateFrom() As String
        Get
            Return ResourceManager.GetString("CRP_DateFrom", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_DateTo() As String
        Get
            Return ResourceManager.GetString("CRP_DateTo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_DefaultManufacture() As String
        Get
            Return ResourceManager.GetString("CRP_DefaultManufacture", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_DefineProperties() As String
        Get
            Return ResourceManager.GetString("CRP_DefineProperties", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_DifferentOptions() As String
        Get
            Return ResourceManager.GetString("CRP_DifferentOptions", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Discard_Changes() As String
        Get
            Return ResourceManager.GetString("CRP_Discard_Changes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_DuplicateRules() As String
        Get
            Return ResourceManager.GetString("CRP_DuplicateRules", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Efficiency() As String
        Get
            Return ResourceManager.GetString("CRP_Efficiency", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Fail_Save() As String
        Get
            Return ResourceManager.GetString("CRP_Fail_Save", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_FailStartSession() As String
        Get
            Return ResourceManager.GetString("CRP_FailStartSession", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_FiltersChange() As String
        Get
            Return ResourceManager.GetString("CRP_FiltersChange", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_HoursShifts() As String
        Get
            Return ResourceManager.GetString("CRP_HoursShifts", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_IntegrationCode() As String
        Get
            Return ResourceManager.GetString("CRP_IntegrationCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_IntegrationCodes() As String
        Get
            Return ResourceManager.GetString("CRP_IntegrationCodes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Invalid_ConfiguredRules() As String
        Get
            Return ResourceManager.GetString("CRP_Invalid_ConfiguredRules", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Invalid_RecipeRange() As String
        Get
            Return ResourceManager.GetString("CRP_Invalid_RecipeRange", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Invalid_SelectManufacturingCenter() As String
        Get
            Return ResourceManager.GetString("CRP_Invalid_SelectManufacturingCenter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Invalid_SelectProductionCenter() As String
        Get
            Return ResourceManager.GetString("CRP_Invalid_SelectProductionCenter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Invalid_SelectWorkGroups() As String
        Get
            Return ResourceManager.GetString("CRP_Invalid_SelectWorkGroups", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Invalid_StemsRange() As String
        Get
            Return ResourceManager.GetString("CRP_Invalid_StemsRange", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_InvalidCapacity() As String
        Get
            Return ResourceManager.GetString("CRP_InvalidCapacity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_InvalidCapacity2() As String
        Get
            Return ResourceManager.GetString("CRP_InvalidCapacity2", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_InvalidEfficiency() As String
        Get
            Return ResourceManager.GetString("CRP_InvalidEfficiency", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_InvalidFebRange() As String
        Get
            Return ResourceManager.GetString("CRP_InvalidFebRange", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_InvalidHours() As String
        Get
            Return ResourceManager.GetString("CRP_InvalidHours", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_InvalidNumShifts() As String
        Get
            Return ResourceManager.GetString("CRP_InvalidNumShifts", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_InvalidProductivityDateRange() As String
        Get
            Return ResourceManager.GetString("CRP_InvalidProductivityDateRange", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_InvalidProductivityRange() As String
        Get
            Return ResourceManager.GetString("CRP_InvalidProductivityRange", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_InvalidTotalHours() As String
        Get
            Return ResourceManager.GetString("CRP_InvalidTotalHours", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_InvalidUoMValue() As String
        Get
            Return ResourceManager.GetString("CRP_InvalidUoMValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Matrix_Title() As String
        Get
            Return ResourceManager.GetString("CRP_Matrix_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_MatrixDenominator() As String
        Get
            Return ResourceManager.GetString("CRP_MatrixDenominator", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_MatrixNumerator() As String
        Get
            Return ResourceManager.GetString("CRP_MatrixNumerator", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_MatrixOption() As String
        Get
            Return ResourceManager.GetString("CRP_MatrixOption", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_ModifyAssigment() As String
        Get
            Return ResourceManager.GetString("CRP_ModifyAssigment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_NoChangesToSave() As String
        Get
            Return ResourceManager.GetString("CRP_NoChangesToSave", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_NoOrderPartializationSelected() As String
        Get
            Return ResourceManager.GetString("CRP_NoOrderPartializationSelected", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_NoRowsSelectedToAssign() As String
        Get
            Return ResourceManager.GetString("CRP_NoRowsSelectedToAssign", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_NoRowsSelectedToUnassign() As String
        Get
            Return ResourceManager.GetString("CRP_NoRowsSelectedToUnassign", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_NotAssignedOrders() As String
        Get
            Return ResourceManager.GetString("CRP_NotAssignedOrders", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_NotSaveShanges() As String
        Get
            Return ResourceManager.GetString("CRP_NotSaveShanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_NumOfShifts() As String
        Get
            Return ResourceManager.GetString("CRP_NumOfShifts", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_OptionsRequired() As String
        Get
            Return ResourceManager.GetString("CRP_OptionsRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Order() As String
        Get
            Return ResourceManager.GetString("CRP_Order", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_OrderId() As String
        Get
            Return ResourceManager.GetString("CRP_OrderId", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_OverlappingRules() As String
        Get
            Return ResourceManager.GetString("CRP_OverlappingRules", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_PageSetting_Title() As String
        Get
            Return ResourceManager.GetString("CRP_PageSetting_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_PartializationBoxesAtZero() As String
        Get
            Return ResourceManager.GetString("CRP_PartializationBoxesAtZero", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_PartializeOrdersOnShipment() As String
        Get
            Return ResourceManager.GetString("CRP_PartializeOrdersOnShipment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_PlaceHolder_IntegrationCode() As String
        Get
            Return ResourceManager.GetString("CRP_PlaceHolder_IntegrationCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_PONumber() As String
        Get
            Return ResourceManager.GetString("CRP_PONumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_ProductionCenterRequired() As String
        Get
            Return ResourceManager.GetString("CRP_ProductionCenterRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_ProductionDateRequired() As String
        Get
            Return ResourceManager.GetString("CRP_ProductionDateRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Productivity_Title() As String
        Get
            Return ResourceManager.GetString("CRP_Productivity_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_ProductType() As String
        Get
            Return ResourceManager.GetString("CRP_ProductType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_PropertiesDefined() As String
        Get
            Return ResourceManager.GetString("CRP_PropertiesDefined", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_RecipeId() As String
        Get
            Return ResourceManager.GetString("CRP_RecipeId", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Remove_Rule() As String
        Get
            Return ResourceManager.GetString("CRP_Remove_Rule", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_RequiredFields() As String
        Get
            Return ResourceManager.GetString("CRP_RequiredFields", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Rules_Title() As String
        Get
            Return ResourceManager.GetString("CRP_Rules_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Save() As String
        Get
            Return ResourceManager.GetString("CRP_Save", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_SaveFail() As String
        Get
            Return ResourceManager.GetString("CRP_SaveFail", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_SaveFailCapacity() As String
        Get
            Return ResourceManager.GetString("CRP_SaveFailCapacity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_SaveFailPartialization() As String
        Get
            Return ResourceManager.GetString("CRP_SaveFailPartialization", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_SaveProductivityFail() As String
        Get
            Return ResourceManager.GetString("CRP_SaveProductivityFail", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_SaveProductivitySuccess() As String
        Get
            Return ResourceManager.GetString("CRP_SaveProductivitySuccess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_SaveSuccess() As String
        Get
            Return ResourceManager.GetString("CRP_SaveSuccess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_SaveSuccessCapacity() As String
        Get
            Return ResourceManager.GetString("CRP_SaveSuccessCapacity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_SaveSuccessPartialization() As String
        Get
            Return ResourceManager.GetString("CRP_SaveSuccessPartialization", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Search() As String
        Get
            Return ResourceManager.GetString("CRP_Search", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_SelectCategories() As String
        Get
            Return ResourceManager.GetString("CRP_SelectCategories", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_SelectCustomers() As String
        Get
            Return ResourceManager.GetString("CRP_SelectCustomers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Selected_Items() As String
        Get
            Return ResourceManager.GetString("CRP_Selected_Items", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_SelectedCustomers() As String
        Get
            Return ResourceManager.GetString("CRP_SelectedCustomers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_SetFilters() As String
        Get
            Return ResourceManager.GetString("CRP_SetFilters", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_ShipDateRequired() As String
        Get
            Return ResourceManager.GetString("CRP_ShipDateRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Stems() As String
        Get
            Return ResourceManager.GetString("CRP_Stems", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_StemsHour() As String
        Get
            Return ResourceManager.GetString("CRP_StemsHour", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Success_Save() As String
        Get
            Return ResourceManager.GetString("CRP_Success_Save", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Title() As String
        Get
            Return ResourceManager.GetString("CRP_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_Unassign() As String
        Get
            Return ResourceManager.GetString("CRP_Unassign", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_UnassignationFail() As String
        Get
            Return ResourceManager.GetString("CRP_UnassignationFail", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_UnassignationSucess() As String
        Get
            Return ResourceManager.GetString("CRP_UnassignationSucess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_UoM() As String
        Get
            Return ResourceManager.GetString("CRP_UoM", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CRP_WorkGroup() As String
        Get
            Return ResourceManager.GetString("CRP_WorkGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Cubes() As String
        Get
            Return ResourceManager.GetString("Cubes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CubicRate() As String
        Get
            Return ResourceManager.GetString("CubicRate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Cultures() As String
        Get
            Return ResourceManager.GetString("Cultures", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Currency() As String
        Get
            Return ResourceManager.GetString("Currency", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Current() As String
        Get
            Return ResourceManager.GetString("Current", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentHarvestWeek() As String
        Get
            Return ResourceManager.GetString("CurrentHarvestWeek", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentLocation() As String
        Get
            Return ResourceManager.GetString("CurrentLocation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentRecipe() As String
        Get
            Return ResourceManager.GetString("CurrentRecipe", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentReplacement() As String
        Get
            Return ResourceManager.GetString("CurrentReplacement", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentSelection() As String
        Get
            Return ResourceManager.GetString("CurrentSelection", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CustGroup() As String
        Get
            Return ResourceManager.GetString("CustGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Customer() As String
        Get
            Return ResourceManager.GetString("Customer", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CustomerAccountNro() As String
        Get
            Return ResourceManager.GetString("CustomerAccountNro", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CustomerAlreadyExists() As String
        Get
            Return ResourceManager.GetString("CustomerAlreadyExists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CustomerBoxDifferentFromCurrentPicking() As String
        Get
            Return ResourceManager.GetString("CustomerBoxDifferentFromCurrentPicking", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CustomerClaim() As String
        Get
            Return ResourceManager.GetString("CustomerClaim", resourceCulture)
        End Get
    End Property

End Class
