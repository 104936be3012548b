Partial Public Class JalriNoLocalization

    Public Shared ReadOnly Property ProductConformance() As String
        Get
            Return ResourceManager.GetString("ProductConformance", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductDoesNotExist() As String
        Get
            Return ResourceManager.GetString("ProductDoesNotExist", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductFilters() As String
        Get
            Return ResourceManager.GetString("ProductFilters", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Production() As String
        Get
            Return ResourceManager.GetString("Production", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Production_BOM_Stems() As String
        Get
            Return ResourceManager.GetString("Production_BOM_Stems", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductionCenter() As String
        Get
            Return ResourceManager.GetString("ProductionCenter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductionDate() As String
        Get
            Return ResourceManager.GetString("ProductionDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductionLabelsPrinting() As String
        Get
            Return ResourceManager.GetString("ProductionLabelsPrinting", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductionOrder() As String
        Get
            Return ResourceManager.GetString("ProductionOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductionOrderNoFound() As String
        Get
            Return ResourceManager.GetString("ProductionOrderNoFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductionOrders() As String
        Get
            Return ResourceManager.GetString("ProductionOrders", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductionPlannedOrders() As String
        Get
            Return ResourceManager.GetString("ProductionPlannedOrders", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductionPlant() As String
        Get
            Return ResourceManager.GetString("ProductionPlant", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductionPlants() As String
        Get
            Return ResourceManager.GetString("ProductionPlants", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductionProjection() As String
        Get
            Return ResourceManager.GetString("ProductionProjection", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductionType() As String
        Get
            Return ResourceManager.GetString("ProductionType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductIsAlreadyAdded() As String
        Get
            Return ResourceManager.GetString("ProductIsAlreadyAdded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductName() As String
        Get
            Return ResourceManager.GetString("ProductName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductNameExplosion() As String
        Get
            Return ResourceManager.GetString("ProductNameExplosion", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductRecipe() As String
        Get
            Return ResourceManager.GetString("ProductRecipe", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductRequest() As String
        Get
            Return ResourceManager.GetString("ProductRequest", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductRestricted() As String
        Get
            Return ResourceManager.GetString("ProductRestricted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Products() As String
        Get
            Return ResourceManager.GetString("Products", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Products_Products_Comparator() As String
        Get
            Return ResourceManager.GetString("Products_Products_Comparator", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductSaleStandingLineCannotBeDeleted() As String
        Get
            Return ResourceManager.GetString("ProductSaleStandingLineCannotBeDeleted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductsDefinition() As String
        Get
            Return ResourceManager.GetString("ProductsDefinition", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductsNotSavedPreviouslyWillBeDeleted() As String
        Get
            Return ResourceManager.GetString("ProductsNotSavedPreviouslyWillBeDeleted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductSpecifications() As String
        Get
            Return ResourceManager.GetString("ProductSpecifications", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProductType() As String
        Get
            Return ResourceManager.GetString("ProductType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Profile() As String
        Get
            Return ResourceManager.GetString("Profile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Program() As String
        Get
            Return ResourceManager.GetString("Program", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProjectedHarvestDate() As String
        Get
            Return ResourceManager.GetString("ProjectedHarvestDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProjectedHarvestWeek() As String
        Get
            Return ResourceManager.GetString("ProjectedHarvestWeek", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProjectedWeek() As String
        Get
            Return ResourceManager.GetString("ProjectedWeek", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Propagation() As String
        Get
            Return ResourceManager.GetString("Propagation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Properties() As String
        Get
            Return ResourceManager.GetString("Properties", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PropertyCannotBeDeleteBecauseItHasADependence() As String
        Get
            Return ResourceManager.GetString("PropertyCannotBeDeleteBecauseItHasADependence", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PropertyFacilities() As String
        Get
            Return ResourceManager.GetString("PropertyFacilities", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PropertyHasNoSelectOptions() As String
        Get
            Return ResourceManager.GetString("PropertyHasNoSelectOptions", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PropertyLocations() As String
        Get
            Return ResourceManager.GetString("PropertyLocations", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PropertyManagement() As String
        Get
            Return ResourceManager.GetString("PropertyManagement", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Proposal() As String
        Get
            Return ResourceManager.GetString("Proposal", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProposalHasBeenRemoved() As String
        Get
            Return ResourceManager.GetString("ProposalHasBeenRemoved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Proposed() As String
        Get
            Return ResourceManager.GetString("Proposed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProposedBunches() As String
        Get
            Return ResourceManager.GetString("ProposedBunches", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property proposeddate() As String
        Get
            Return ResourceManager.GetString("proposeddate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProposedPieces() As String
        Get
            Return ResourceManager.GetString("ProposedPieces", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Protestant() As String
        Get
            Return ResourceManager.GetString("Protestant", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ProveedorCertifications() As String
        Get
            Return ResourceManager.GetString("ProveedorCertifications", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Provisional_Stems() As String
        Get
            Return ResourceManager.GetString("Provisional_Stems", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PullDate() As String
        Get
            Return ResourceManager.GetString("PullDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PullDateFormat() As String
        Get
            Return ResourceManager.GetString("PullDateFormat", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PullDates() As String
        Get
            Return ResourceManager.GetString("PullDates", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PullDateTitle() As String
        Get
            Return ResourceManager.GetString("PullDateTitle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PurchaseOrder() As String
        Get
            Return ResourceManager.GetString("PurchaseOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PurchaseOrderEntry() As String
        Get
            Return ResourceManager.GetString("PurchaseOrderEntry", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PurchaseOrders() As String
        Get
            Return ResourceManager.GetString("PurchaseOrders", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PurchaseOrderSaved() As String
        Get
            Return ResourceManager.GetString("PurchaseOrderSaved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PurchaseOrdersReceiving() As String
        Get
            Return ResourceManager.GetString("PurchaseOrdersReceiving", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Purchases() As String
        Get
            Return ResourceManager.GetString("Purchases", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PWDModified() As String
        Get
            Return ResourceManager.GetString("PWDModified", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Qty() As String
        Get
            Return ResourceManager.GetString("Qty", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QualityIssue() As String
        Get
            Return ResourceManager.GetString("QualityIssue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QualityIssues() As String
        Get
            Return ResourceManager.GetString("QualityIssues", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QualityReport() As String
        Get
            Return ResourceManager.GetString("QualityReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Quantity() As String
        Get
            Return ResourceManager.GetString("Quantity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QuantityHarvest() As String
        Get
            Return ResourceManager.GetString("QuantityHarvest", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QuantityPerBunch() As String
        Get
            Return ResourceManager.GetString("QuantityPerBunch", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QuantityPlanted() As String
        Get
            Return ResourceManager.GetString("QuantityPlanted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Quarter() As String
        Get
            Return ResourceManager.GetString("Quarter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QueryError() As String
        Get
            Return ResourceManager.GetString("QueryError", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QuickAccess() As String
        Get
            Return ResourceManager.GetString("QuickAccess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QuickEmployee() As String
        Get
            Return ResourceManager.GetString("QuickEmployee", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QuickFill() As String
        Get
            Return ResourceManager.GetString("QuickFill", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QuickFilling() As String
        Get
            Return ResourceManager.GetString("QuickFilling", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QuickProduct() As String
        Get
            Return ResourceManager.GetString("QuickProduct", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property QuickSearch() As String
        Get
            Return ResourceManager.GetString("QuickSearch", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Race() As String
        Get
            Return ResourceManager.GetString("Race", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Race_Black() As String
        Get
            Return ResourceManager.GetString("Race_Black", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Race_Indian() As String
        Get
            Return ResourceManager.GetString("Race_Indian", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Race_Latin() As String
        Get
            Return ResourceManager.GetString("Race_Latin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Race_Oriental() As String
        Get
            Return ResourceManager.GetString("Race_Oriental", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Race_White() As String
        Get
            Return ResourceManager.GetString("Race_White", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Rate() As String
        Get
            Return ResourceManager.GetString("Rate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RateProduct() As String
        Get
            Return ResourceManager.GetString("RateProduct", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Read() As String
        Get
            Return ResourceManager.GetString("Read", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReadedBunches() As String
        Get
            Return ResourceManager.GetString("ReadedBunches", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReadedStems() As String
        Get
            Return ResourceManager.GetString("ReadedStems", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReadyPlantingBeedDate() As String
        Get
            Return ResourceManager.GetString("ReadyPlantingBeedDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReadyPlantingBeedWeek() As String
        Get
            Return ResourceManager.GetString("ReadyPlantingBeedWeek", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Real() As String
        Get
            Return ResourceManager.GetString("Real", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RealOrder() As String
        Get
            Return ResourceManager.GetString("RealOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RealTime() As String
        Get
            Return ResourceManager.GetString("RealTime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reaping() As String
        Get
            Return ResourceManager.GetString("Reaping", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reason() As String
        Get
            Return ResourceManager.GetString("Reason", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reason_ThereAreNotFinishTime() As String
        Get
            Return ResourceManager.GetString("Reason_ThereAreNotFinishTime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reason_ThereAreNotStartTime() As String
        Get
            Return ResourceManager.GetString("Reason_ThereAreNotStartTime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reason_YouCannotSplitABreak() As String
        Get
            Return ResourceManager.GetString("Reason_YouCannotSplitABreak", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reassigning() As String
        Get
            Return ResourceManager.GetString("Reassigning", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Rec_() As String
        Get
            Return ResourceManager.GetString("Rec_", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Recalculate() As String
        Get
            Return ResourceManager.GetString("Recalculate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Receivable() As String
        Get
            Return ResourceManager.GetString("Receivable", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Receive() As String
        Get
            Return ResourceManager.GetString("Receive", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Received() As String
        Get
            Return ResourceManager.GetString("Received", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Received_Female() As String
        Get
            Return ResourceManager.GetString("Received_Female", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReceivingListAWB() As String
        Get
            Return ResourceManager.GetString("ReceivingListAWB", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reception() As String
        Get
            Return ResourceManager.GetString("Reception", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReceptionBy() As String
        Get
            Return ResourceManager.GetString("ReceptionBy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReceptionLabelHasNoInformation() As String
        Get
            Return ResourceManager.GetString("ReceptionLabelHasNoInformation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReceptionLabelsPrinting() As String
        Get
            Return ResourceManager.GetString("ReceptionLabelsPrinting", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Recipe() As String
        Get
            Return ResourceManager.GetString("Recipe", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RecipeAdjustment() As String
        Get
            Return ResourceManager.GetString("RecipeAdjustment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RecipeCode() As String
        Get
            Return ResourceManager.GetString("RecipeCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RecipeHasBeenSavedSuccessfully() As String
        Get
            Return ResourceManager.GetString("RecipeHasBeenSavedSuccessfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RecipeLine() As String
        Get
            Return ResourceManager.GetString("RecipeLine", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RecipeNumber() As String
        Get
            Return ResourceManager.GetString("RecipeNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RecipeOrderAdjusted() As String
        Get
            Return ResourceManager.GetString("RecipeOrderAdjusted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Recipes() As String
        Get
            Return ResourceManager.GetString("Recipes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RecipeSettings() As String
        Get
            Return ResourceManager.GetString("RecipeSettings", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Recipient() As String
        Get
            Return ResourceManager.GetString("Recipient", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Record() As String
        Get
            Return ResourceManager.GetString("Record", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Records() As String
        Get
            Return ResourceManager.GetString("Records", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reference() As String
        Get
            Return ResourceManager.GetString("Reference", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReferenceCost() As String
        Get
            Return ResourceManager.GetString("ReferenceCost", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Refresh() As String
        Get
            Return ResourceManager.GetString("Refresh", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RefreshPlanningShipments() As String
        Get
            Return ResourceManager.GetString("RefreshPlanningShipments", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Refund() As String
        Get
            Return ResourceManager.GetString("Refund", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RegisterBag() As String
        Get
            Return ResourceManager.GetString("RegisterBag", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RegisterHarvest() As String
        Get
            Return ResourceManager.GetString("RegisterHarvest", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RegisterOutputOrders() As String
        Get
            Return ResourceManager.GetString("RegisterOutputOrders", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RegularPO() As String
        Get
            Return ResourceManager.GetString("RegularPO", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reject() As String
        Get
            Return ResourceManager.GetString("Reject", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Rejected() As String
        Get
            Return ResourceManager.GetString("Rejected", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RejectedBy() As String
        Get
            Return ResourceManager.GetString("RejectedBy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Rejecteds() As String
        Get
            Return ResourceManager.GetString("Rejecteds", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Relationship() As String
        Get
            Return ResourceManager.GetString("Relationship", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Release() As String
        Get
            Return ResourceManager.GetString("Release", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Released() As String
        Get
            Return ResourceManager.GetString("Released", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReleaseDate() As String
        Get
            Return ResourceManager.GetString("ReleaseDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Religion() As String
        Get
            Return ResourceManager.GetString("Religion", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReloadPage() As String
        Get
            Return ResourceManager.GetString("ReloadPage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RememberMe() As String
        Get
            Return ResourceManager.GetString("RememberMe", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Remission() As String
        Get
            Return ResourceManager.GetString("Remission", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Remote() As String
        Get
            Return ResourceManager.GetString("Remote", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RemoveProposal() As String
        Get
            Return ResourceManager.GetString("RemoveProposal", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RemoveProposalFail() As String
        Get
            Return ResourceManager.GetString("RemoveProposalFail", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RemoveProposalSucess() As String
        Get
            Return ResourceManager.GetString("RemoveProposalSucess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RemoveTheLinkOfTheFollowingProperties() As String
        Get
            Return ResourceManager.GetString("RemoveTheLinkOfTheFollowingProperties", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RemovingDate() As String
        Get
            Return ResourceManager.GetString("RemovingDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Repeat_BulkFlower_Products() As String
        Get
            Return ResourceManager.GetString("Repeat_BulkFlower_Products", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Repeated() As String
        Get
            Return ResourceManager.GetString("Repeated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Replace() As String
        Get
            Return ResourceManager.GetString("Replace", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReplacementFlowers() As String
        Get
            Return ResourceManager.GetString("ReplacementFlowers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReplacementHardgood() As String
        Get
            Return ResourceManager.GetString("ReplacementHardgood", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReportByStems() As String
        Get
            Return ResourceManager.GetString("ReportByStems", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReportLanguage() As String
        Get
            Return ResourceManager.GetString("ReportLanguage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReportPercentages() As String
        Get
            Return ResourceManager.GetString("ReportPercentages", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reports() As String
        Get
            Return ResourceManager.GetString("Reports", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReportShippingByBoxes() As String
        Get
            Return ResourceManager.GetString("ReportShippingByBoxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReportType() As String
        Get
            Return ResourceManager.GetString("ReportType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reprint() As String
        Get
            Return ResourceManager.GetString("Reprint", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReprintBasketLabels() As String
        Get
            Return ResourceManager.GetString("ReprintBasketLabels", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reprocessing() As String
        Get
            Return ResourceManager.GetString("Reprocessing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Request() As String
        Get
            Return ResourceManager.GetString("Request", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RequestCategory() As String
        Get
            Return ResourceManager.GetString("RequestCategory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RequestDateTime() As String
        Get
            Return ResourceManager.GetString("RequestDateTime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Requested() As String
        Get
            Return ResourceManager.GetString("Requested", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RequestedDate() As String
        Get
            Return ResourceManager.GetString("RequestedDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RequestNumber() As String
        Get
            Return ResourceManager.GetString("RequestNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RequestType() As String
        Get
            Return ResourceManager.GetString("RequestType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Required() As String
        Get
            Return ResourceManager.GetString("Required", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reserved() As String
        Get
            Return ResourceManager.GetString("Reserved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reset() As String
        Get
            Return ResourceManager.GetString("Reset", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ResetYouPassword() As String
        Get
            Return ResourceManager.GetString("ResetYouPassword", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ResidenceInformation() As String
        Get
            Return ResourceManager.GetString("ResidenceInformation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Restore() As String
        Get
            Return ResourceManager.GetString("Restore", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Restricted() As String
        Get
            Return ResourceManager.GetString("Restricted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RetailPrice() As String
        Get
            Return ResourceManager.GetString("RetailPrice", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RetirementPlan() As String
        Get
            Return ResourceManager.GetString("RetirementPlan", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RetirementPlants() As String
        Get
            Return ResourceManager.GetString("RetirementPlants", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Retirements() As String
        Get
            Return ResourceManager.GetString("Retirements", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Return_BulkFlowerOrder() As String
        Get
            Return ResourceManager.GetString("Return_BulkFlowerOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReturnCancelation() As String
        Get
            Return ResourceManager.GetString("ReturnCancelation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReturnDate() As String
        Get
            Return ResourceManager.GetString("ReturnDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReturnedUnits() As String
        Get
            Return ResourceManager.GetString("ReturnedUnits", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReturnNo() As String
        Get
            Return ResourceManager.GetString("ReturnNo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Returns() As String
        Get
            Return ResourceManager.GetString("Returns", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ReturnToInventory() As String
        Get
            Return ResourceManager.GetString("ReturnToInventory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Role() As String
        Get
            Return ResourceManager.GetString("Role", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Rooting() As String
        Get
            Return ResourceManager.GetString("Rooting", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Rose() As String
        Get
            Return ResourceManager.GetString("Rose", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RoseBouquet() As String
        Get
            Return ResourceManager.GetString("RoseBouquet", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Rotation() As String
        Get
            Return ResourceManager.GetString("Rotation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RotationDays() As String
        Get
            Return ResourceManager.GetString("RotationDays", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RotationLabel() As String
        Get
            Return ResourceManager.GetString("RotationLabel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Route() As String
        Get
            Return ResourceManager.GetString("Route", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RowQuantity() As String
        Get
            Return ResourceManager.GetString("RowQuantity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RowsInShipmentSelected() As String
        Get
            Return ResourceManager.GetString("RowsInShipmentSelected", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RowsWithEmpyDatesHaveBeenExcluded() As String
        Get
            Return ResourceManager.GetString("RowsWithEmpyDatesHaveBeenExcluded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RulesShipment() As String
        Get
            Return ResourceManager.GetString("RulesShipment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Salary() As String
        Get
            Return ResourceManager.GetString("Salary", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SalaryType() As String
        Get
            Return ResourceManager.GetString("SalaryType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sale() As String
        Get
            Return ResourceManager.GetString("Sale", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaleOrder() As String
        Get
            Return ResourceManager.GetString("SaleOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaleOrderEntry() As String
        Get
            Return ResourceManager.GetString("SaleOrderEntry", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaleOrderLineProductSubstituted() As String
        Get
            Return ResourceManager.GetString("SaleOrderLineProductSubstituted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaleOrdersSummary() As String
        Get
            Return ResourceManager.GetString("SaleOrdersSummary", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sales() As String
        Get
            Return ResourceManager.GetString("Sales", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sales_List_Standing_Request() As String
        Get
            Return ResourceManager.GetString("Sales_List_Standing_Request", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sales_Order_Entry() As String
        Get
            Return ResourceManager.GetString("Sales_Order_Entry", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sales_Standing_Request() As String
        Get
            Return ResourceManager.GetString("Sales_Standing_Request", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sales_Standing_Request_Approval() As String
        Get
            Return ResourceManager.GetString("Sales_Standing_Request_Approval", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SalesAgreement() As String
        Get
            Return ResourceManager.GetString("SalesAgreement", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SalesComments() As String
        Get
            Return ResourceManager.GetString("SalesComments", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SalesOrderReturn() As String
        Get
            Return ResourceManager.GetString("SalesOrderReturn", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SalesOrders() As String
        Get
            Return ResourceManager.GetString("SalesOrders", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SalesPerson() As String
        Get
            Return ResourceManager.GetString("SalesPerson", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SalesProgram() As String
        Get
            Return ResourceManager.GetString("SalesProgram", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaleStandingOrderInstances() As String
        Get
            Return ResourceManager.GetString("SaleStandingOrderInstances", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaleStandingOrderSavedSuccesfully() As String
        Get
            Return ResourceManager.GetString("SaleStandingOrderSavedSuccesfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SalesTax() As String
        Get
            Return ResourceManager.GetString("SalesTax", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SalesTaxExemptNumber() As String
        Get
            Return ResourceManager.GetString("SalesTaxExemptNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SalesTaxExemptYear() As String
        Get
            Return ResourceManager.GetString("SalesTaxExemptYear", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SalesType() As String
        Get
            Return ResourceManager.GetString("SalesType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaleType() As String
        Get
            Return ResourceManager.GetString("SaleType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sample() As String
        Get
            Return ResourceManager.GetString("Sample", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SampleIsMissing() As String
        Get
            Return ResourceManager.GetString("SampleIsMissing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SampleType() As String
        Get
            Return ResourceManager.GetString("SampleType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sat() As String
        Get
            Return ResourceManager.GetString("Sat", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SatisfactorySubstitution() As String
        Get
            Return ResourceManager.GetString("SatisfactorySubstitution", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Saturday() As String
        Get
            Return ResourceManager.GetString("Saturday", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Save() As String
        Get
            Return ResourceManager.GetString("Save", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveAndCopy() As String
        Get
            Return ResourceManager.GetString("SaveAndCopy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveAndNew() As String
        Get
            Return ResourceManager.GetString("SaveAndNew", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveAndReplicate() As String
        Get
            Return ResourceManager.GetString("SaveAndReplicate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveAndRotation() As String
        Get
            Return ResourceManager.GetString("SaveAndRotation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveAsNew() As String
        Get
            Return ResourceManager.GetString("SaveAsNew", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Savebeforecopynewflowers() As String
        Get
            Return ResourceManager.GetString("Savebeforecopynewflowers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveBeforeYouContinue() As String
        Get
            Return ResourceManager.GetString("SaveBeforeYouContinue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveChanges() As String
        Get
            Return ResourceManager.GetString("SaveChanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveFailed() As String
        Get
            Return ResourceManager.GetString("SaveFailed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveFilters() As String
        Get
            Return ResourceManager.GetString("SaveFilters", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveForApproval() As String
        Get
            Return ResourceManager.GetString("SaveForApproval", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveInspection() As String
        Get
            Return ResourceManager.GetString("SaveInspection", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveNew() As String
        Get
            Return ResourceManager.GetString("SaveNew", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SavenNew() As String
        Get
            Return ResourceManager.GetString("SavenNew", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveOrSearchProductBefore() As String
        Get
            Return ResourceManager.GetString("SaveOrSearchProductBefore", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SavePlannedDateFail() As String
        Get
            Return ResourceManager.GetString("SavePlannedDateFail", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SavePlannedDateSucess() As String
        Get
            Return ResourceManager.GetString("SavePlannedDateSucess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveRecordBeforeYouContinue() As String
        Get
            Return ResourceManager.GetString("SaveRecordBeforeYouContinue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveWarning() As String
        Get
            Return ResourceManager.GetString("SaveWarning", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property saving() As String
        Get
            Return ResourceManager.GetString("saving", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Scan() As String
        Get
            Return ResourceManager.GetString("Scan", resourceCulture)
        End Get
    End Property
End Class
