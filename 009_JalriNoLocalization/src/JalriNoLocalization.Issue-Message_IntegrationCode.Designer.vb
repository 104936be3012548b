Option Strict On
Option Explicit On


Partial Public Class JalriNoLocalization

    Public Shared ReadOnly Property Issue() As String
        Get
            Return ResourceManager.GetString("Issue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IssuesList() As String
        Get
            Return ResourceManager.GetString("IssuesList", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Item() As String
        Get
            Return ResourceManager.GetString("Item", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ItemCode() As String
        Get
            Return ResourceManager.GetString("ItemCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ItemsModified() As String
        Get
            Return ResourceManager.GetString("ItemsModified", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ItemsPerPage() As String
        Get
            Return ResourceManager.GetString("ItemsPerPage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ItIsEmpty() As String
        Get
            Return ResourceManager.GetString("ItIsEmpty", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ITradeBoxes() As String
        Get
            Return ResourceManager.GetString("ITradeBoxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ITradeBoxesDifference() As String
        Get
            Return ResourceManager.GetString("ITradeBoxesDifference", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ITradeProduct() As String
        Get
            Return ResourceManager.GetString("ITradeProduct", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ITradeSlot() As String
        Get
            Return ResourceManager.GetString("ITradeSlot", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Jewish() As String
        Get
            Return ResourceManager.GetString("Jewish", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property JobAgency() As String
        Get
            Return ResourceManager.GetString("JobAgency", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property JobTitle() As String
        Get
            Return ResourceManager.GetString("JobTitle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property JulianDate() As String
        Get
            Return ResourceManager.GetString("JulianDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property JulianDateFormat() As String
        Get
            Return ResourceManager.GetString("JulianDateFormat", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property JulianDateTitle() As String
        Get
            Return ResourceManager.GetString("JulianDateTitle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property KeyBoardGuide() As String
        Get
            Return ResourceManager.GetString("KeyBoardGuide", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LabelManagement() As String
        Get
            Return ResourceManager.GetString("LabelManagement", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LabelPrinting() As String
        Get
            Return ResourceManager.GetString("LabelPrinting", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Labels() As String
        Get
            Return ResourceManager.GetString("Labels", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LabelsPrintingUnit() As String
        Get
            Return ResourceManager.GetString("LabelsPrintingUnit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LabelType() As String
        Get
            Return ResourceManager.GetString("LabelType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Labor() As String
        Get
            Return ResourceManager.GetString("Labor", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LaborCost() As String
        Get
            Return ResourceManager.GetString("LaborCost", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LandAreas() As String
        Get
            Return ResourceManager.GetString("LandAreas", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Language() As String
        Get
            Return ResourceManager.GetString("Language", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Large_Amount_BulkFlower() As String
        Get
            Return ResourceManager.GetString("Large_Amount_BulkFlower", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LargeCycle() As String
        Get
            Return ResourceManager.GetString("LargeCycle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Last() As String
        Get
            Return ResourceManager.GetString("Last", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastBoxinPallet() As String
        Get
            Return ResourceManager.GetString("LastBoxinPallet", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastChange() As String
        Get
            Return ResourceManager.GetString("LastChange", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastDateSold() As String
        Get
            Return ResourceManager.GetString("LastDateSold", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastDownloadLE() As String
        Get
            Return ResourceManager.GetString("LastDownloadLE", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastLogIn() As String
        Get
            Return ResourceManager.GetString("LastLogIn", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastModification() As String
        Get
            Return ResourceManager.GetString("LastModification", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastName() As String
        Get
            Return ResourceManager.GetString("LastName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastOrder() As String
        Get
            Return ResourceManager.GetString("LastOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastOrderReference() As String
        Get
            Return ResourceManager.GetString("LastOrderReference", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastPage() As String
        Get
            Return ResourceManager.GetString("LastPage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastRecord() As String
        Get
            Return ResourceManager.GetString("LastRecord", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastSearch() As String
        Get
            Return ResourceManager.GetString("LastSearch", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LblAssigned() As String
        Get
            Return ResourceManager.GetString("LblAssigned", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property lblDefaultBoxesPallet() As String
        Get
            Return ResourceManager.GetString("lblDefaultBoxesPallet", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LblModified() As String
        Get
            Return ResourceManager.GetString("LblModified", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LblPending() As String
        Get
            Return ResourceManager.GetString("LblPending", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LblPlanned() As String
        Get
            Return ResourceManager.GetString("LblPlanned", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Leaf() As String
        Get
            Return ResourceManager.GetString("Leaf", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LeastData() As String
        Get
            Return ResourceManager.GetString("LeastData", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LeastSelectBOM() As String
        Get
            Return ResourceManager.GetString("LeastSelectBOM", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Legalize() As String
        Get
            Return ResourceManager.GetString("Legalize", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Legalize_BulkFlowerOrden() As String
        Get
            Return ResourceManager.GetString("Legalize_BulkFlowerOrden", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Lenght() As String
        Get
            Return ResourceManager.GetString("Lenght", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Length() As String
        Get
            Return ResourceManager.GetString("Length", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property level() As String
        Get
            Return ResourceManager.GetString("level", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LevelProd() As String
        Get
            Return ResourceManager.GetString("LevelProd", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property License() As String
        Get
            Return ResourceManager.GetString("License", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Light() As String
        Get
            Return ResourceManager.GetString("Light", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Line() As String
        Get
            Return ResourceManager.GetString("Line", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LineComments() As String
        Get
            Return ResourceManager.GetString("LineComments", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LineCost() As String
        Get
            Return ResourceManager.GetString("LineCost", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LineId() As String
        Get
            Return ResourceManager.GetString("LineId", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LinkedTo() As String
        Get
            Return ResourceManager.GetString("LinkedTo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property List() As String
        Get
            Return ResourceManager.GetString("List", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ListOf() As String
        Get
            Return ResourceManager.GetString("ListOf", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ListOfBoxes() As String
        Get
            Return ResourceManager.GetString("ListOfBoxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ListOfCandles() As String
        Get
            Return ResourceManager.GetString("ListOfCandles", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ListOfCardboards() As String
        Get
            Return ResourceManager.GetString("ListOfCardboards", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ListOfContainers() As String
        Get
            Return ResourceManager.GetString("ListOfContainers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ListOfEmployees() As String
        Get
            Return ResourceManager.GetString("ListOfEmployees", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ListOfHardgoods() As String
        Get
            Return ResourceManager.GetString("ListOfHardgoods", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ListOfPicks() As String
        Get
            Return ResourceManager.GetString("ListOfPicks", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ListOfUsers() As String
        Get
            Return ResourceManager.GetString("ListOfUsers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ListRoles() As String
        Get
            Return ResourceManager.GetString("ListRoles", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadBoxes() As String
        Get
            Return ResourceManager.GetString("LoadBoxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadDefaultHardgoodsOf() As String
        Get
            Return ResourceManager.GetString("LoadDefaultHardgoodsOf", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Loaded() As String
        Get
            Return ResourceManager.GetString("Loaded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadFarmLinesFailed() As String
        Get
            Return ResourceManager.GetString("LoadFarmLinesFailed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Loading() As String
        Get
            Return ResourceManager.GetString("Loading", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadingDataFromTV() As String
        Get
            Return ResourceManager.GetString("LoadingDataFromTV", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadNumber() As String
        Get
            Return ResourceManager.GetString("LoadNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadOnlyProperFlowers() As String
        Get
            Return ResourceManager.GetString("LoadOnlyProperFlowers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadOrderFailed() As String
        Get
            Return ResourceManager.GetString("LoadOrderFailed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadOrderLinesFailed() As String
        Get
            Return ResourceManager.GetString("LoadOrderLinesFailed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadPicture() As String
        Get
            Return ResourceManager.GetString("LoadPicture", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadPictures() As String
        Get
            Return ResourceManager.GetString("LoadPictures", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadRecipesFailed() As String
        Get
            Return ResourceManager.GetString("LoadRecipesFailed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadSerialNumbers() As String
        Get
            Return ResourceManager.GetString("LoadSerialNumbers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoadVendorsFailed() As String
        Get
            Return ResourceManager.GetString("LoadVendorsFailed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Loc_Message_checkOrdenInvalid() As String
        Get
            Return ResourceManager.GetString("Loc_Message_checkOrdenInvalid", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Loc_Message_ErrorMaxCardBoardAllowed() As String
        Get
            Return ResourceManager.GetString("Loc_Message_ErrorMaxCardBoardAllowed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Loc_Message_ErrorMaxCardBoardQuantityAllowed() As String
        Get
            Return ResourceManager.GetString("Loc_Message_ErrorMaxCardBoardQuantityAllowed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Loc_Message_NumberCheckOrden() As String
        Get
            Return ResourceManager.GetString("Loc_Message_NumberCheckOrden", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Loc_Message_OrderRecalculated() As String
        Get
            Return ResourceManager.GetString("Loc_Message_OrderRecalculated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Loc_Message_RecalculatedSuccess() As String
        Get
            Return ResourceManager.GetString("Loc_Message_RecalculatedSuccess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LocalAge() As String
        Get
            Return ResourceManager.GetString("LocalAge", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Localization() As String
        Get
            Return ResourceManager.GetString("Localization", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LocalMarket() As String
        Get
            Return ResourceManager.GetString("LocalMarket", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Location() As String
        Get
            Return ResourceManager.GetString("Location", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LocationDate() As String
        Get
            Return ResourceManager.GetString("LocationDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LocationLabel() As String
        Get
            Return ResourceManager.GetString("LocationLabel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Log() As String
        Get
            Return ResourceManager.GetString("Log", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LogDate() As String
        Get
            Return ResourceManager.GetString("LogDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LOGFile() As String
        Get
            Return ResourceManager.GetString("LOGFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LoginAd_InternalServerError() As String
        Get
            Return ResourceManager.GetString("LoginAd_InternalServerError", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LogInTime() As String
        Get
            Return ResourceManager.GetString("LogInTime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Logout() As String
        Get
            Return ResourceManager.GetString("Logout", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Lost_Female() As String
        Get
            Return ResourceManager.GetString("Lost_Female", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Lost_Male() As String
        Get
            Return ResourceManager.GetString("Lost_Male", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LostBoxes() As String
        Get
            Return ResourceManager.GetString("LostBoxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LostBunches() As String
        Get
            Return ResourceManager.GetString("LostBunches", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MailNotificacionCentral() As String
        Get
            Return ResourceManager.GetString("MailNotificacionCentral", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MailSubjectDate() As String
        Get
            Return ResourceManager.GetString("MailSubjectDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MailTitleCentral() As String
        Get
            Return ResourceManager.GetString("MailTitleCentral", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MainTask() As String
        Get
            Return ResourceManager.GetString("MainTask", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Major() As String
        Get
            Return ResourceManager.GetString("Major", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Male() As String
        Get
            Return ResourceManager.GetString("Male", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Manage() As String
        Get
            Return ResourceManager.GetString("Manage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Managed() As String
        Get
            Return ResourceManager.GetString("Managed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ManagementDateTime() As String
        Get
            Return ResourceManager.GetString("ManagementDateTime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ManagementPerson() As String
        Get
            Return ResourceManager.GetString("ManagementPerson", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ManualAssignment() As String
        Get
            Return ResourceManager.GetString("ManualAssignment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ManualEntry() As String
        Get
            Return ResourceManager.GetString("ManualEntry", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Manufacture() As String
        Get
            Return ResourceManager.GetString("Manufacture", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ManufactureDate() As String
        Get
            Return ResourceManager.GetString("ManufactureDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ManufactureParameters() As String
        Get
            Return ResourceManager.GetString("ManufactureParameters", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ManufactureProgrammingConsole() As String
        Get
            Return ResourceManager.GetString("ManufactureProgrammingConsole", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ManufacturingCenter() As String
        Get
            Return ResourceManager.GetString("ManufacturingCenter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ManufacturingInstructions() As String
        Get
            Return ResourceManager.GetString("ManufacturingInstructions", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaritalStatus() As String
        Get
            Return ResourceManager.GetString("MaritalStatus", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MarkAs() As String
        Get
            Return ResourceManager.GetString("MarkAs", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Marketing() As String
        Get
            Return ResourceManager.GetString("Marketing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Married() As String
        Get
            Return ResourceManager.GetString("Married", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MasiveProperties() As String
        Get
            Return ResourceManager.GetString("MasiveProperties", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Massive() As String
        Get
            Return ResourceManager.GetString("Massive", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MassiveRequest() As String
        Get
            Return ResourceManager.GetString("MassiveRequest", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Master() As String
        Get
            Return ResourceManager.GetString("Master", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MasterGuide() As String
        Get
            Return ResourceManager.GetString("MasterGuide", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Material() As String
        Get
            Return ResourceManager.GetString("Material", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaterialInventoryLabel() As String
        Get
            Return ResourceManager.GetString("MaterialInventoryLabel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaterialOrder() As String
        Get
            Return ResourceManager.GetString("MaterialOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaterialOrderNoFound() As String
        Get
            Return ResourceManager.GetString("MaterialOrderNoFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaterialOutput() As String
        Get
            Return ResourceManager.GetString("MaterialOutput", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaterialOutputCode() As String
        Get
            Return ResourceManager.GetString("MaterialOutputCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaterialOutputOrderIncomplete() As String
        Get
            Return ResourceManager.GetString("MaterialOutputOrderIncomplete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaterialOutputTitle() As String
        Get
            Return ResourceManager.GetString("MaterialOutputTitle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaterialPlanningDate() As String
        Get
            Return ResourceManager.GetString("MaterialPlanningDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaterialsCategory() As String
        Get
            Return ResourceManager.GetString("MaterialsCategory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaterialsPlanning() As String
        Get
            Return ResourceManager.GetString("MaterialsPlanning", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaterialStatus() As String
        Get
            Return ResourceManager.GetString("MaterialStatus", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaterialStatusHistory() As String
        Get
            Return ResourceManager.GetString("MaterialStatusHistory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Matrices() As String
        Get
            Return ResourceManager.GetString("Matrices", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaxAllowedSearchDays() As String
        Get
            Return ResourceManager.GetString("MaxAllowedSearchDays", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaximAdvance() As String
        Get
            Return ResourceManager.GetString("MaximAdvance", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Maxmustbegreaterthan() As String
        Get
            Return ResourceManager.GetString("Maxmustbegreaterthan", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaxValueRequired() As String
        Get
            Return ResourceManager.GetString("MaxValueRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MaxvalueTop() As String
        Get
            Return ResourceManager.GetString("MaxvalueTop", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Measure() As String
        Get
            Return ResourceManager.GetString("Measure", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MenuItems() As String
        Get
            Return ResourceManager.GetString("MenuItems", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MenuTemplate() As String
        Get
            Return ResourceManager.GetString("MenuTemplate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MenuTemplates() As String
        Get
            Return ResourceManager.GetString("MenuTemplates", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message() As String
        Get
            Return ResourceManager.GetString("Message", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_AdjustmentTypeWillbeDeletedPermanently() As String
        Get
            Return ResourceManager.GetString("Message_AdjustmentTypeWillbeDeletedPermanently", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property message_AfterThatYouCannotUndoThisChange() As String
        Get
            Return ResourceManager.GetString("message_AfterThatYouCannotUndoThisChange", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_AllTheBoxesScannedWillBeDeleted() As String
        Get
            Return ResourceManager.GetString("Message_AllTheBoxesScannedWillBeDeleted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_AnalysisRequired() As String
        Get
            Return ResourceManager.GetString("Message_AnalysisRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_AppliedBreakIsNotValid() As String
        Get
            Return ResourceManager.GetString("Message_AppliedBreakIsNotValid", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ApplyBreakToSelectedIntervals() As String
        Get
            Return ResourceManager.GetString("Message_ApplyBreakToSelectedIntervals", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_AreYouSureYouWantToDeleteTheSelectedLabels() As String
        Get
            Return ResourceManager.GetString("Message_AreYouSureYouWantToDeleteTheSelectedLabels", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_AreYouSureYouWantToReturnItToTheInventory() As String
        Get
            Return ResourceManager.GetString("Message_AreYouSureYouWantToReturnItToTheInventory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_AssignmentsWereAddedToOrder() As String
        Get
            Return ResourceManager.GetString("Message_AssignmentsWereAddedToOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_BedAlreadyAssigned() As String
        Get
            Return ResourceManager.GetString("Message_BedAlreadyAssigned", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_BoxesIsNotValid() As String
        Get
            Return ResourceManager.GetString("Message_BoxesIsNotValid", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_BoxesWereAlreadyAssigned() As String
        Get
            Return ResourceManager.GetString("Message_BoxesWereAlreadyAssigned", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_BoxesWereAlreadyInvoiced() As String
        Get
            Return ResourceManager.GetString("Message_BoxesWereAlreadyInvoiced", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_BreaksCannotBeApplyiedInTheFollowingIntervals() As String
        Get
            Return ResourceManager.GetString("Message_BreaksCannotBeApplyiedInTheFollowingIntervals", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_CannotBeUpdateTotemp() As String
        Get
            Return ResourceManager.GetString("Message_CannotBeUpdateTotemp", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ChangeParam() As String
        Get
            Return ResourceManager.GetString("Message_ChangeParam", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ChangeWeekParam() As String
        Get
            Return ResourceManager.GetString("Message_ChangeWeekParam", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ChangingCompanyShipTo() As String
        Get
            Return ResourceManager.GetString("Message_ChangingCompanyShipTo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_clickToEdit() As String
        Get
            Return ResourceManager.GetString("Message_clickToEdit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ClosingSession() As String
        Get
            Return ResourceManager.GetString("Message_ClosingSession", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_CodeAlreadyAdded() As String
        Get
            Return ResourceManager.GetString("Message_CodeAlreadyAdded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ColorsCannotBeLoaded() As String
        Get
            Return ResourceManager.GetString("Message_ColorsCannotBeLoaded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ContainsSingleQuote() As String
        Get
            Return ResourceManager.GetString("Message_ContainsSingleQuote", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_convertOrderMultiStore() As String
        Get
            Return ResourceManager.GetString("Message_convertOrderMultiStore", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_CostPerUnitIsNotValid() As String
        Get
            Return ResourceManager.GetString("Message_CostPerUnitIsNotValid", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_CurrentNodeHasDescendantsMustRemoveFirst() As String
        Get
            Return ResourceManager.GetString("Message_CurrentNodeHasDescendantsMustRemoveFirst", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_CustomerDoesntBelongFacility() As String
        Get
            Return ResourceManager.GetString("Message_CustomerDoesntBelongFacility", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_CustomerDoesntDefaultLocation() As String
        Get
            Return ResourceManager.GetString("Message_CustomerDoesntDefaultLocation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_DailyTimeAttendance() As String
        Get
            Return ResourceManager.GetString("Message_DailyTimeAttendance", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_DateToMustBeGreaterThanOrEqualToDatefrom() As String
        Get
            Return ResourceManager.GetString("Message_DateToMustBeGreaterThanOrEqualToDatefrom", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_DoesNotExist() As String
        Get
            Return ResourceManager.GetString("Message_DoesNotExist", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_DontCloseOrReloadOnCopyOrder() As String
        Get
            Return ResourceManager.GetString("Message_DontCloseOrReloadOnCopyOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_DoubleClickToEditCustomer() As String
        Get
            Return ResourceManager.GetString("Message_DoubleClickToEditCustomer", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_DoubleClickToEditOrder() As String
        Get
            Return ResourceManager.GetString("Message_DoubleClickToEditOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_Download_GSLocalServices() As String
        Get
            Return ResourceManager.GetString("Message_Download_GSLocalServices", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_DoYouWantReplacePullDateOldValues() As String
        Get
            Return ResourceManager.GetString("Message_DoYouWantReplacePullDateOldValues", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_DoYouWantToContinue() As String
        Get
            Return ResourceManager.GetString("Message_DoYouWantToContinue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_DoYouWantToGetFlowerCostAnyway() As String
        Get
            Return ResourceManager.GetString("Message_DoYouWantToGetFlowerCostAnyway", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_DoYouWantToProceed() As String
        Get
            Return ResourceManager.GetString("Message_DoYouWantToProceed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_DueDateGreaterThanShippingDate() As String
        Get
            Return ResourceManager.GetString("Message_DueDateGreaterThanShippingDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_DuplicateCustomerPO() As String
        Get
            Return ResourceManager.GetString("Message_DuplicateCustomerPO", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_EmailRepeated() As String
        Get
            Return ResourceManager.GetString("Message_EmailRepeated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_EmployeeCodeNotValid() As String
        Get
            Return ResourceManager.GetString("Message_EmployeeCodeNotValid", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_EmployeeNroScannedIsNotValid() As String
        Get
            Return ResourceManager.GetString("Message_EmployeeNroScannedIsNotValid", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_EmptyField() As String
        Get
            Return ResourceManager.GetString("Message_EmptyField", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_EndDateMustBeGreaterThanOrEqualToStartDate() As String
        Get
            Return ResourceManager.GetString("Message_EndDateMustBeGreaterThanOrEqualToStartDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ErasingDataSession() As String
        Get
            Return ResourceManager.GetString("Message_ErasingDataSession", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ErrorBoxesShipment() As String
        Get
            Return ResourceManager.GetString("Message_ErrorBoxesShipment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ErrorCreatingBulkProduct() As String
        Get
            Return ResourceManager.GetString("Message_ErrorCreatingBulkProduct", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ErrorGetInvoice() As String
        Get
            Return ResourceManager.GetString("Message_ErrorGetInvoice", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ErrorGetInvoiceOrderStatus() As String
        Get
            Return ResourceManager.GetString("Message_ErrorGetInvoiceOrderStatus", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ErrorGetInvoiceStillProduction() As String
        Get
            Return ResourceManager.GetString("Message_ErrorGetInvoiceStillProduction", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ErrorGetMinDaysBeforeOrdering() As String
        Get
            Return ResourceManager.GetString("Message_ErrorGetMinDaysBeforeOrdering", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ErrorGetOrderRestrictions() As String
        Get
            Return ResourceManager.GetString("Message_ErrorGetOrderRestrictions", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ErrorGettingCountry() As String
        Get
            Return ResourceManager.GetString("Message_ErrorGettingCountry", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_ErrorSaveParam() As String
        Get
            Return ResourceManager.GetString("Message_ErrorSaveParam", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_FacilityInvalidLocation() As String
        Get
            Return ResourceManager.GetString("Message_FacilityInvalidLocation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_FieldMustBeNumeric() As String
        Get
            Return ResourceManager.GetString("Message_FieldMustBeNumeric", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_FlashRequired() As String
        Get
            Return ResourceManager.GetString("Message_FlashRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_FlashToNoSelectRange() As String
        Get
            Return ResourceManager.GetString("Message_FlashToNoSelectRange", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_FlowerGrade() As String
        Get
            Return ResourceManager.GetString("Message_FlowerGrade", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_FlowerType() As String
        Get
            Return ResourceManager.GetString("Message_FlowerType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_FollowingWeekswillnotCreatedfortheOrder() As String
        Get
            Return ResourceManager.GetString("Message_FollowingWeekswillnotCreatedfortheOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_FromLessFromConfiguration() As String
        Get
            Return ResourceManager.GetString("Message_FromLessFromConfiguration", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_FromNotGreaterTo() As String
        Get
            Return ResourceManager.GetString("Message_FromNotGreaterTo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_FromRequired() As String
        Get
            Return ResourceManager.GetString("Message_FromRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_headerTooltip_AutomaticBill() As String
        Get
            Return ResourceManager.GetString("Message_headerTooltip_AutomaticBill", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Message_IntegrationCodeAlreadyAdded() As String
        Get
            Return ResourceManager.GetString("Message_IntegrationCodeAlreadyAdded", resourceCulture)
        End Get
    End Property
End Class
