Option Strict On
Option Explicit On

Partial Public Class JalriNoLocalization

    Public Shared ReadOnly Property NegativeQuantities() As String
        Get
            Return ResourceManager.GetString("NegativeQuantities", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NegotiationsRules() As String
        Get
            Return ResourceManager.GetString("NegotiationsRules", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Net() As String
        Get
            Return ResourceManager.GetString("Net", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NetAmount() As String
        Get
            Return ResourceManager.GetString("NetAmount", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NetMargin() As String
        Get
            Return ResourceManager.GetString("NetMargin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NetStems() As String
        Get
            Return ResourceManager.GetString("NetStems", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewBill() As String
        Get
            Return ResourceManager.GetString("NewBill", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewCandle() As String
        Get
            Return ResourceManager.GetString("NewCandle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewCandles() As String
        Get
            Return ResourceManager.GetString("NewCandles", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewCardboard() As String
        Get
            Return ResourceManager.GetString("NewCardboard", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewCardboards() As String
        Get
            Return ResourceManager.GetString("NewCardboards", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewContainer() As String
        Get
            Return ResourceManager.GetString("NewContainer", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewContainers() As String
        Get
            Return ResourceManager.GetString("NewContainers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewGradeHasBeenCreatedForThisFlower() As String
        Get
            Return ResourceManager.GetString("NewGradeHasBeenCreatedForThisFlower", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewHardgoods() As String
        Get
            Return ResourceManager.GetString("NewHardgoods", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewOrder() As String
        Get
            Return ResourceManager.GetString("NewOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewOther() As String
        Get
            Return ResourceManager.GetString("NewOther", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewPick() As String
        Get
            Return ResourceManager.GetString("NewPick", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewPicks() As String
        Get
            Return ResourceManager.GetString("NewPicks", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewSleeve() As String
        Get
            Return ResourceManager.GetString("NewSleeve", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewValue() As String
        Get
            Return ResourceManager.GetString("NewValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NextPage() As String
        Get
            Return ResourceManager.GetString("NextPage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NO() As String
        Get
            Return ResourceManager.GetString("NO", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoAssignedBunches() As String
        Get
            Return ResourceManager.GetString("NoAssignedBunches", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoChangesToSave() As String
        Get
            Return ResourceManager.GetString("NoChangesToSave", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoChangesWereSavedOnTheMoo() As String
        Get
            Return ResourceManager.GetString("NoChangesWereSavedOnTheMoo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoCoincidenceFound() As String
        Get
            Return ResourceManager.GetString("NoCoincidenceFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoComments() As String
        Get
            Return ResourceManager.GetString("NoComments", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoData() As String
        Get
            Return ResourceManager.GetString("NoData", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoDataExcel() As String
        Get
            Return ResourceManager.GetString("NoDataExcel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoEnpoint() As String
        Get
            Return ResourceManager.GetString("NoEnpoint", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoFarmsWereFound() As String
        Get
            Return ResourceManager.GetString("NoFarmsWereFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoInconsistenciesFound() As String
        Get
            Return ResourceManager.GetString("NoInconsistenciesFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoItemsModified() As String
        Get
            Return ResourceManager.GetString("NoItemsModified", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoLabelsWereGenerated() As String
        Get
            Return ResourceManager.GetString("NoLabelsWereGenerated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Non_standardQuantity() As String
        Get
            Return ResourceManager.GetString("Non_standardQuantity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property None() As String
        Get
            Return ResourceManager.GetString("None", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoOrderSelectedToAssignShipment() As String
        Get
            Return ResourceManager.GetString("NoOrderSelectedToAssignShipment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoPrinted() As String
        Get
            Return ResourceManager.GetString("NoPrinted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoReleased() As String
        Get
            Return ResourceManager.GetString("NoReleased", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoRemission() As String
        Get
            Return ResourceManager.GetString("NoRemission", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoSelectedBunches() As String
        Get
            Return ResourceManager.GetString("NoSelectedBunches", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoShipmentstoUpload() As String
        Get
            Return ResourceManager.GetString("NoShipmentstoUpload", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotAccepted() As String
        Get
            Return ResourceManager.GetString("NotAccepted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotActionSelected() As String
        Get
            Return ResourceManager.GetString("NotActionSelected", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotAllowedToPlanOrdersWithZeroBoxes() As String
        Get
            Return ResourceManager.GetString("NotAllowedToPlanOrdersWithZeroBoxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotAssortment() As String
        Get
            Return ResourceManager.GetString("NotAssortment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotCategory() As String
        Get
            Return ResourceManager.GetString("NotCategory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoteDescription() As String
        Get
            Return ResourceManager.GetString("NoteDescription", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotEntryMode() As String
        Get
            Return ResourceManager.GetString("NotEntryMode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoteNumber() As String
        Get
            Return ResourceManager.GetString("NoteNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Notes() As String
        Get
            Return ResourceManager.GetString("Notes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotExistInTheInitialInventory() As String
        Get
            Return ResourceManager.GetString("NotExistInTheInitialInventory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotFarmLinesSelected() As String
        Get
            Return ResourceManager.GetString("NotFarmLinesSelected", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotFound() As String
        Get
            Return ResourceManager.GetString("NotFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotFoundResults() As String
        Get
            Return ResourceManager.GetString("NotFoundResults", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotHaveSelectedBoxType() As String
        Get
            Return ResourceManager.GetString("NotHaveSelectedBoxType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotHaveSelectedProduct() As String
        Get
            Return ResourceManager.GetString("NotHaveSelectedProduct", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Notifications() As String
        Get
            Return ResourceManager.GetString("Notifications", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotImplementedAnyActionSelectedLines() As String
        Get
            Return ResourceManager.GetString("NotImplementedAnyActionSelectedLines", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotLinesSelected() As String
        Get
            Return ResourceManager.GetString("NotLinesSelected", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotProperty() As String
        Get
            Return ResourceManager.GetString("NotProperty", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotRead() As String
        Get
            Return ResourceManager.GetString("NotRead", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotReplaced() As String
        Get
            Return ResourceManager.GetString("NotReplaced", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotReport() As String
        Get
            Return ResourceManager.GetString("NotReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotRequired() As String
        Get
            Return ResourceManager.GetString("NotRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotSavedOrdersToAssignManufacturingCenters() As String
        Get
            Return ResourceManager.GetString("NotSavedOrdersToAssignManufacturingCenters", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotSelectedSubstitution() As String
        Get
            Return ResourceManager.GetString("NotSelectedSubstitution", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotSubstitute() As String
        Get
            Return ResourceManager.GetString("NotSubstitute", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotVendorSelected() As String
        Get
            Return ResourceManager.GetString("NotVendorSelected", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoveltyColors() As String
        Get
            Return ResourceManager.GetString("NoveltyColors", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NroPartialization() As String
        Get
            Return ResourceManager.GetString("NroPartialization", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Nullify() As String
        Get
            Return ResourceManager.GetString("Nullify", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Nullify_Order() As String
        Get
            Return ResourceManager.GetString("Nullify_Order", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NullValue() As String
        Get
            Return ResourceManager.GetString("NullValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NumBags() As String
        Get
            Return ResourceManager.GetString("NumBags", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Number() As String
        Get
            Return ResourceManager.GetString("Number", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NumberOfBoxes() As String
        Get
            Return ResourceManager.GetString("NumberOfBoxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NumberOfBunches() As String
        Get
            Return ResourceManager.GetString("NumberOfBunches", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NumberOfPlants() As String
        Get
            Return ResourceManager.GetString("NumberOfPlants", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Observations() As String
        Get
            Return ResourceManager.GetString("Observations", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Odd() As String
        Get
            Return ResourceManager.GetString("Odd", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OfEmployeeContribution() As String
        Get
            Return ResourceManager.GetString("OfEmployeeContribution", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Offered() As String
        Get
            Return ResourceManager.GetString("Offered", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OfLine() As String
        Get
            Return ResourceManager.GetString("OfLine", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ofs() As String
        Get
            Return ResourceManager.GetString("ofs", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OldValue() As String
        Get
            Return ResourceManager.GetString("OldValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Only() As String
        Get
            Return ResourceManager.GetString("Only", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Only_Numbers() As String
        Get
            Return ResourceManager.GetString("Only_Numbers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Only4CausesCanBeEntered() As String
        Get
            Return ResourceManager.GetString("Only4CausesCanBeEntered", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OnlyApplyCredits() As String
        Get
            Return ResourceManager.GetString("OnlyApplyCredits", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OnlyPartner() As String
        Get
            Return ResourceManager.GetString("OnlyPartner", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OnShipment() As String
        Get
            Return ResourceManager.GetString("OnShipment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Open() As String
        Get
            Return ResourceManager.GetString("Open", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OpenMarket() As String
        Get
            Return ResourceManager.GetString("OpenMarket", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OperationIsNotSupportedForThisInstance() As String
        Get
            Return ResourceManager.GetString("OperationIsNotSupportedForThisInstance", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Options() As String
        Get
            Return ResourceManager.GetString("Options", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OptionValue() As String
        Get
            Return ResourceManager.GetString("OptionValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Order() As String
        Get
            Return ResourceManager.GetString("Order", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Order_Fictitious() As String
        Get
            Return ResourceManager.GetString("Order_Fictitious", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Order_Master() As String
        Get
            Return ResourceManager.GetString("Order_Master", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderAssignment() As String
        Get
            Return ResourceManager.GetString("OrderAssignment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderBehavior() As String
        Get
            Return ResourceManager.GetString("OrderBehavior", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderCode() As String
        Get
            Return ResourceManager.GetString("OrderCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderCondition() As String
        Get
            Return ResourceManager.GetString("OrderCondition", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderCreated() As String
        Get
            Return ResourceManager.GetString("OrderCreated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderDate() As String
        Get
            Return ResourceManager.GetString("OrderDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderDueDate() As String
        Get
            Return ResourceManager.GetString("OrderDueDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Ordered() As String
        Get
            Return ResourceManager.GetString("Ordered", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderIsNull() As String
        Get
            Return ResourceManager.GetString("OrderIsNull", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderLinesProductsWillBeChanged() As String
        Get
            Return ResourceManager.GetString("OrderLinesProductsWillBeChanged", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderNo() As String
        Get
            Return ResourceManager.GetString("OrderNo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderNotImported() As String
        Get
            Return ResourceManager.GetString("OrderNotImported", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderNro() As String
        Get
            Return ResourceManager.GetString("OrderNro", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderNumber() As String
        Get
            Return ResourceManager.GetString("OrderNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderP_ONro() As String
        Get
            Return ResourceManager.GetString("OrderP_ONro", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderPlanningDate() As String
        Get
            Return ResourceManager.GetString("OrderPlanningDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderPreassignment() As String
        Get
            Return ResourceManager.GetString("OrderPreassignment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderPreassignmentParameters() As String
        Get
            Return ResourceManager.GetString("OrderPreassignmentParameters", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderReference() As String
        Get
            Return ResourceManager.GetString("OrderReference", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Orders() As String
        Get
            Return ResourceManager.GetString("Orders", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrdersAssignmentPlanningTitle() As String
        Get
            Return ResourceManager.GetString("OrdersAssignmentPlanningTitle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderScanning() As String
        Get
            Return ResourceManager.GetString("OrderScanning", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderShipmentLinesReport() As String
        Get
            Return ResourceManager.GetString("OrderShipmentLinesReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderShipments() As String
        Get
            Return ResourceManager.GetString("OrderShipments", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrdersHistory() As String
        Get
            Return ResourceManager.GetString("OrdersHistory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderStatus() As String
        Get
            Return ResourceManager.GetString("OrderStatus", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderStatusIsReceived() As String
        Get
            Return ResourceManager.GetString("OrderStatusIsReceived", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrdersWillBeChangedToNotReleased() As String
        Get
            Return ResourceManager.GetString("OrdersWillBeChangedToNotReleased", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderToFarmReport() As String
        Get
            Return ResourceManager.GetString("OrderToFarmReport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderType() As String
        Get
            Return ResourceManager.GetString("OrderType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderTypes() As String
        Get
            Return ResourceManager.GetString("OrderTypes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderWillBeChangedToReleased() As String
        Get
            Return ResourceManager.GetString("OrderWillBeChangedToReleased", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrderWithoutLines() As String
        Get
            Return ResourceManager.GetString("OrderWithoutLines", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Original() As String
        Get
            Return ResourceManager.GetString("Original", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OriginalFlowers() As String
        Get
            Return ResourceManager.GetString("OriginalFlowers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OriginalHardgood() As String
        Get
            Return ResourceManager.GetString("OriginalHardgood", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OriginalRecipe() As String
        Get
            Return ResourceManager.GetString("OriginalRecipe", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Orthodox() As String
        Get
            Return ResourceManager.GetString("Orthodox", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Other() As String
        Get
            Return ResourceManager.GetString("Other", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OtherFlowers() As String
        Get
            Return ResourceManager.GetString("OtherFlowers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OtherMaterialsCost() As String
        Get
            Return ResourceManager.GetString("OtherMaterialsCost", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Others_female() As String
        Get
            Return ResourceManager.GetString("Others_female", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Others_male() As String
        Get
            Return ResourceManager.GetString("Others_male", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Out() As String
        Get
            Return ResourceManager.GetString("Out", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Output() As String
        Get
            Return ResourceManager.GetString("Output", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OutputOrder() As String
        Get
            Return ResourceManager.GetString("OutputOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OutputReason() As String
        Get
            Return ResourceManager.GetString("OutputReason", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OutReasons() As String
        Get
            Return ResourceManager.GetString("OutReasons", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OutsourceCosts() As String
        Get
            Return ResourceManager.GetString("OutsourceCosts", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Over() As String
        Get
            Return ResourceManager.GetString("Over", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Overhead() As String
        Get
            Return ResourceManager.GetString("Overhead", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property P_OCarrier() As String
        Get
            Return ResourceManager.GetString("P_OCarrier", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Pack() As String
        Get
            Return ResourceManager.GetString("Pack", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Packager() As String
        Get
            Return ResourceManager.GetString("Packager", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PackagerDoesNotExist() As String
        Get
            Return ResourceManager.GetString("PackagerDoesNotExist", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PackagerProductivity() As String
        Get
            Return ResourceManager.GetString("PackagerProductivity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PackagingReportTitle() As String
        Get
            Return ResourceManager.GetString("PackagingReportTitle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PackagingReportTitle1() As String
        Get
            Return ResourceManager.GetString("PackagingReportTitle1", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Packing() As String
        Get
            Return ResourceManager.GetString("Packing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PackingCost() As String
        Get
            Return ResourceManager.GetString("PackingCost", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PackingHardgoods() As String
        Get
            Return ResourceManager.GetString("PackingHardgoods", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PackingMaterials() As String
        Get
            Return ResourceManager.GetString("PackingMaterials", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PackingPerformanceReportTitle() As String
        Get
            Return ResourceManager.GetString("PackingPerformanceReportTitle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PackingPerformanceTitle() As String
        Get
            Return ResourceManager.GetString("PackingPerformanceTitle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PackingUnits() As String
        Get
            Return ResourceManager.GetString("PackingUnits", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PackNotExact() As String
        Get
            Return ResourceManager.GetString("PackNotExact", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PackUnit() As String
        Get
            Return ResourceManager.GetString("PackUnit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Page() As String
        Get
            Return ResourceManager.GetString("Page", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PageNumber() As String
        Get
            Return ResourceManager.GetString("PageNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Pair() As String
        Get
            Return ResourceManager.GetString("Pair", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Pallet() As String
        Get
            Return ResourceManager.GetString("Pallet", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PalletIsAlreadyShipped() As String
        Get
            Return ResourceManager.GetString("PalletIsAlreadyShipped", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PalletIsFull() As String
        Get
            Return ResourceManager.GetString("PalletIsFull", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ParameterizationTransactionTimes() As String
        Get
            Return ResourceManager.GetString("ParameterizationTransactionTimes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ParametrizationFlash() As String
        Get
            Return ResourceManager.GetString("ParametrizationFlash", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Part() As String
        Get
            Return ResourceManager.GetString("Part", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PartialClose() As String
        Get
            Return ResourceManager.GetString("PartialClose", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Partialization() As String
        Get
            Return ResourceManager.GetString("Partialization", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Partializations() As String
        Get
            Return ResourceManager.GetString("Partializations", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Partially() As String
        Get
            Return ResourceManager.GetString("Partially", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Partner() As String
        Get
            Return ResourceManager.GetString("Partner", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Password() As String
        Get
            Return ResourceManager.GetString("Password", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Paste() As String
        Get
            Return ResourceManager.GetString("Paste", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PasteValues() As String
        Get
            Return ResourceManager.GetString("PasteValues", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Pattern() As String
        Get
            Return ResourceManager.GetString("Pattern", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Pay() As String
        Get
            Return ResourceManager.GetString("Pay", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Payment() As String
        Get
            Return ResourceManager.GetString("Payment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PaymentConditions() As String
        Get
            Return ResourceManager.GetString("PaymentConditions", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PDFCreator() As String
        Get
            Return ResourceManager.GetString("PDFCreator", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Pending() As String
        Get
            Return ResourceManager.GetString("Pending", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PendingAssignShipment() As String
        Get
            Return ResourceManager.GetString("PendingAssignShipment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PendingBunches() As String
        Get
            Return ResourceManager.GetString("PendingBunches", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PendingChanges() As String
        Get
            Return ResourceManager.GetString("PendingChanges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PendingForAssignment() As String
        Get
            Return ResourceManager.GetString("PendingForAssignment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PendingForBOM() As String
        Get
            Return ResourceManager.GetString("PendingForBOM", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PendingForShipment() As String
        Get
            Return ResourceManager.GetString("PendingForShipment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PendingOnly() As String
        Get
            Return ResourceManager.GetString("PendingOnly", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PendingPieces() As String
        Get
            Return ResourceManager.GetString("PendingPieces", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PendingRequest() As String
        Get
            Return ResourceManager.GetString("PendingRequest", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Pendings() As String
        Get
            Return ResourceManager.GetString("Pendings", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PendingStems() As String
        Get
            Return ResourceManager.GetString("PendingStems", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PendingToSaveProposalLE() As String
        Get
            Return ResourceManager.GetString("PendingToSaveProposalLE", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PendingTransfer() As String
        Get
            Return ResourceManager.GetString("PendingTransfer", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Per() As String
        Get
            Return ResourceManager.GetString("Per", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Percentage() As String
        Get
            Return ResourceManager.GetString("Percentage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PercentageFinancialCharges() As String
        Get
            Return ResourceManager.GetString("PercentageFinancialCharges", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PercentageMustbe() As String
        Get
            Return ResourceManager.GetString("PercentageMustbe", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PercentageMustBeEqualTo() As String
        Get
            Return ResourceManager.GetString("PercentageMustBeEqualTo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PercentageMustNotBeGreater() As String
        Get
            Return ResourceManager.GetString("PercentageMustNotBeGreater", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Performance() As String
        Get
            Return ResourceManager.GetString("Performance", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PerformanceFinishedProduct() As String
        Get
            Return ResourceManager.GetString("PerformanceFinishedProduct", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PerformanceStoredRotated() As String
        Get
            Return ResourceManager.GetString("PerformanceStoredRotated", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PeriodName() As String
        Get
            Return ResourceManager.GetString("PeriodName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Permissions() As String
        Get
            Return ResourceManager.GetString("Permissions", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PerNonConformance() As String
        Get
            Return ResourceManager.GetString("PerNonConformance", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PersonalGuarantee() As String
        Get
            Return ResourceManager.GetString("PersonalGuarantee", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PersonalInformation() As String
        Get
            Return ResourceManager.GetString("PersonalInformation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Phone() As String
        Get
            Return ResourceManager.GetString("Phone", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PhysicalInventory() As String
        Get
            Return ResourceManager.GetString("PhysicalInventory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PhysicalInventoryAlreadyStarted() As String
        Get
            Return ResourceManager.GetString("PhysicalInventoryAlreadyStarted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PickingIsComplete() As String
        Get
            Return ResourceManager.GetString("PickingIsComplete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Picture() As String
        Get
            Return ResourceManager.GetString("Picture", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PictureNotAvailable() As String
        Get
            Return ResourceManager.GetString("PictureNotAvailable", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PictureNotLoaded() As String
        Get
            Return ResourceManager.GetString("PictureNotLoaded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Pieces() As String
        Get
            Return ResourceManager.GetString("Pieces", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PiecesInventory() As String
        Get
            Return ResourceManager.GetString("PiecesInventory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PiecesQuantity() As String
        Get
            Return ResourceManager.GetString("PiecesQuantity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PieceType() As String
        Get
            Return ResourceManager.GetString("PieceType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Piezas() As String
        Get
            Return ResourceManager.GetString("Piezas", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Pilot() As String
        Get
            Return ResourceManager.GetString("Pilot", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PilotBeds() As String
        Get
            Return ResourceManager.GetString("PilotBeds", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PilotPlanting() As String
        Get
            Return ResourceManager.GetString("PilotPlanting", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PivotTable() As String
        Get
            Return ResourceManager.GetString("PivotTable", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Plan() As String
        Get
            Return ResourceManager.GetString("Plan", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlanDate() As String
        Get
            Return ResourceManager.GetString("PlanDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Planned() As String
        Get
            Return ResourceManager.GetString("Planned", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlannedParts() As String
        Get
            Return ResourceManager.GetString("PlannedParts", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Planning() As String
        Get
            Return ResourceManager.GetString("Planning", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlanningLoad() As String
        Get
            Return ResourceManager.GetString("PlanningLoad", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlanningOrder() As String
        Get
            Return ResourceManager.GetString("PlanningOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlanningOrderLine() As String
        Get
            Return ResourceManager.GetString("PlanningOrderLine", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlanningParameters() As String
        Get
            Return ResourceManager.GetString("PlanningParameters", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlanningShipments() As String
        Get
            Return ResourceManager.GetString("PlanningShipments", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Plans() As String
        Get
            Return ResourceManager.GetString("Plans", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlantedArea() As String
        Get
            Return ResourceManager.GetString("PlantedArea", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Planting() As String
        Get
            Return ResourceManager.GetString("Planting", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlantingAreas() As String
        Get
            Return ResourceManager.GetString("PlantingAreas", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlantingDate() As String
        Get
            Return ResourceManager.GetString("PlantingDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlantingPlans() As String
        Get
            Return ResourceManager.GetString("PlantingPlans", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlantingType() As String
        Get
            Return ResourceManager.GetString("PlantingType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlantingWeek() As String
        Get
            Return ResourceManager.GetString("PlantingWeek", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlantLifeCycle() As String
        Get
            Return ResourceManager.GetString("PlantLifeCycle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Plants() As String
        Get
            Return ResourceManager.GetString("Plants", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PlantsProvider() As String
        Get
            Return ResourceManager.GetString("PlantsProvider", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Plate() As String
        Get
            Return ResourceManager.GetString("Plate", resourceCulture)
        End Get
    End Property

End Class
