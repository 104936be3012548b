
Partial Public Class JalriNoLocalization
    
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
    
    Private Shared resourceMan As Global.System.Resources.ResourceManager
    
    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                resourceMan = New Global.System.Resources.ResourceManager("JalriNo.Localization.JalriNoLocalization", GetType(JalriNoLocalization).Assembly)
            End If
            Return resourceMan
        End Get
    End Property
    
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    Public Shared ReadOnly Property ApplyEarlyPaymentDiscount() As String
        Get
            Return ResourceManager.GetString("ApplyEarlyPaymentDiscount", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ApplyFinancialCharges() As String
        Get
            Return ResourceManager.GetString("ApplyFinancialCharges", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ApplyGST() As String
        Get
            Return ResourceManager.GetString("ApplyGST", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ApplySave() As String
        Get
            Return ResourceManager.GetString("ApplySave", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Approval() As String
        Get
            Return ResourceManager.GetString("Approval", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ApprovalRequired() As String
        Get
            Return ResourceManager.GetString("ApprovalRequired", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Approved() As String
        Get
            Return ResourceManager.GetString("Approved", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ApprovedBy() As String
        Get
            Return ResourceManager.GetString("ApprovedBy", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ApproveUC() As String
        Get
            Return ResourceManager.GetString("ApproveUC", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ApproveVC() As String
        Get
            Return ResourceManager.GetString("ApproveVC", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Area() As String
        Get
            Return ResourceManager.GetString("Area", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AreasAndPlantsByBlock() As String
        Get
            Return ResourceManager.GetString("AreasAndPlantsByBlock", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AreDuplicatedInColorGroup() As String
        Get
            Return ResourceManager.GetString("AreDuplicatedInColorGroup", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AreYouSureYouWant() As String
        Get
            Return ResourceManager.GetString("AreYouSureYouWant", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AreYouSureYouWantToDeleteTheBed() As String
        Get
            Return ResourceManager.GetString("AreYouSureYouWantToDeleteTheBed", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AreYouSureYouWantToDeleteTheBlock() As String
        Get
            Return ResourceManager.GetString("AreYouSureYouWantToDeleteTheBlock", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Arguments() As String
        Get
            Return ResourceManager.GetString("Arguments", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Arrangement() As String
        Get
            Return ResourceManager.GetString("Arrangement", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Assign() As String
        Get
            Return ResourceManager.GetString("Assign", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Assignation() As String
        Get
            Return ResourceManager.GetString("Assignation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignBasicColors() As String
        Get
            Return ResourceManager.GetString("AssignBasicColors", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Assigned() As String
        Get
            Return ResourceManager.GetString("Assigned", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignedBoxes() As String
        Get
            Return ResourceManager.GetString("AssignedBoxes", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignedBoxesCentral() As String
        Get
            Return ResourceManager.GetString("AssignedBoxesCentral", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignedPieces() As String
        Get
            Return ResourceManager.GetString("AssignedPieces", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignedTo() As String
        Get
            Return ResourceManager.GetString("AssignedTo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignGrower() As String
        Get
            Return ResourceManager.GetString("AssignGrower", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignManufacturingCenters() As String
        Get
            Return ResourceManager.GetString("AssignManufacturingCenters", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Assignment() As String
        Get
            Return ResourceManager.GetString("Assignment", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignmentDate() As String
        Get
            Return ResourceManager.GetString("AssignmentDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignmentModel() As String
        Get
            Return ResourceManager.GetString("AssignmentModel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignmentStatuses() As String
        Get
            Return ResourceManager.GetString("AssignmentStatuses", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignmentWindow() As String
        Get
            Return ResourceManager.GetString("AssignmentWindow", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignTo() As String
        Get
            Return ResourceManager.GetString("AssignTo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssignVendor() As String
        Get
            Return ResourceManager.GetString("AssignVendor", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Assorted() As String
        Get
            Return ResourceManager.GetString("Assorted", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssortedBoxesPrinting() As String
        Get
            Return ResourceManager.GetString("AssortedBoxesPrinting", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AssortedProductRequired() As String
        Get
            Return ResourceManager.GetString("AssortedProductRequired", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Assortment() As String
        Get
            Return ResourceManager.GetString("Assortment", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Atheistic() As String
        Get
            Return ResourceManager.GetString("Atheistic", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AtLeast1AssociatedWithoutSeeding() As String
        Get
            Return ResourceManager.GetString("AtLeast1AssociatedWithoutSeeding", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AtLeast1BedSelected() As String
        Get
            Return ResourceManager.GetString("AtLeast1BedSelected", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Attachments() As String
        Get
            Return ResourceManager.GetString("Attachments", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AutoFill() As String
        Get
            Return ResourceManager.GetString("AutoFill", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AutofillBlankFields() As String
        Get
            Return ResourceManager.GetString("AutofillBlankFields", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AutoFillCost() As String
        Get
            Return ResourceManager.GetString("AutoFillCost", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Automatic_Bill() As String
        Get
            Return ResourceManager.GetString("Automatic_Bill", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AutomaticBoxSizeChanged() As String
        Get
            Return ResourceManager.GetString("AutomaticBoxSizeChanged", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Available() As String
        Get
            Return ResourceManager.GetString("Available", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AvailableBunches() As String
        Get
            Return ResourceManager.GetString("AvailableBunches", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Availables() As String
        Get
            Return ResourceManager.GetString("Availables", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AvailableWithoutRoot() As String
        Get
            Return ResourceManager.GetString("AvailableWithoutRoot", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AverageAgeOfPlants() As String
        Get
            Return ResourceManager.GetString("AverageAgeOfPlants", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AverageTime() As String
        Get
            Return ResourceManager.GetString("AverageTime", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AWB() As String
        Get
            Return ResourceManager.GetString("AWB", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AWBDate() As String
        Get
            Return ResourceManager.GetString("AWBDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AWBDay() As String
        Get
            Return ResourceManager.GetString("AWBDay", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AWBDestination() As String
        Get
            Return ResourceManager.GetString("AWBDestination", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AWBEvents() As String
        Get
            Return ResourceManager.GetString("AWBEvents", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AWBMonth() As String
        Get
            Return ResourceManager.GetString("AWBMonth", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AWBNumber() As String
        Get
            Return ResourceManager.GetString("AWBNumber", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property AWBYear() As String
        Get
            Return ResourceManager.GetString("AWBYear", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Back() As String
        Get
            Return ResourceManager.GetString("Back", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BackToOrder() As String
        Get
            Return ResourceManager.GetString("BackToOrder", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BackToPlanning() As String
        Get
            Return ResourceManager.GetString("BackToPlanning", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bag() As String
        Get
            Return ResourceManager.GetString("Bag", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BagLabel() As String
        Get
            Return ResourceManager.GetString("BagLabel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bags() As String
        Get
            Return ResourceManager.GetString("Bags", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bank() As String
        Get
            Return ResourceManager.GetString("Bank", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BaseCost() As String
        Get
            Return ResourceManager.GetString("BaseCost", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BasicColors() As String
        Get
            Return ResourceManager.GetString("BasicColors", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Basket() As String
        Get
            Return ResourceManager.GetString("Basket", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Baskets() As String
        Get
            Return ResourceManager.GetString("Baskets", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Batch() As String
        Get
            Return ResourceManager.GetString("Batch", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BatchAssignment() As String
        Get
            Return ResourceManager.GetString("BatchAssignment", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BatchFile() As String
        Get
            Return ResourceManager.GetString("BatchFile", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bed() As String
        Get
            Return ResourceManager.GetString("Bed", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bed_Bank() As String
        Get
            Return ResourceManager.GetString("Bed_Bank", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BedCode() As String
        Get
            Return ResourceManager.GetString("BedCode", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BedID() As String
        Get
            Return ResourceManager.GetString("BedID", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BedName() As String
        Get
            Return ResourceManager.GetString("BedName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Beds() As String
        Get
            Return ResourceManager.GetString("Beds", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Beds_ships() As String
        Get
            Return ResourceManager.GetString("Beds_ships", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BedsAlreadyAssigned() As String
        Get
            Return ResourceManager.GetString("BedsAlreadyAssigned", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BedsForAssign() As String
        Get
            Return ResourceManager.GetString("BedsForAssign", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BedType() As String
        Get
            Return ResourceManager.GetString("BedType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Before() As String
        Get
            Return ResourceManager.GetString("Before", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Benefits() As String
        Get
            Return ResourceManager.GetString("Benefits", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bid() As String
        Get
            Return ResourceManager.GetString("Bid", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bill() As String
        Get
            Return ResourceManager.GetString("Bill", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Billable() As String
        Get
            Return ResourceManager.GetString("Billable", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BillerCity() As String
        Get
            Return ResourceManager.GetString("BillerCity", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BillerState() As String
        Get
            Return ResourceManager.GetString("BillerState", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BillerZipCode() As String
        Get
            Return ResourceManager.GetString("BillerZipCode", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BillingAddress() As String
        Get
            Return ResourceManager.GetString("BillingAddress", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BillingInfo() As String
        Get
            Return ResourceManager.GetString("BillingInfo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BillingMode() As String
        Get
            Return ResourceManager.GetString("BillingMode", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BillingRuleThree() As String
        Get
            Return ResourceManager.GetString("BillingRuleThree", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BillName() As String
        Get
            Return ResourceManager.GetString("BillName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BillOfMaterials() As String
        Get
            Return ResourceManager.GetString("BillOfMaterials", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BillOfMaterialsEntry() As String
        Get
            Return ResourceManager.GetString("BillOfMaterialsEntry", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BillOfMaterialsOrders() As String
        Get
            Return ResourceManager.GetString("BillOfMaterialsOrders", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BillTo() As String
        Get
            Return ResourceManager.GetString("BillTo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BiologicalTargets() As String
        Get
            Return ResourceManager.GetString("BiologicalTargets", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BirthDate() As String
        Get
            Return ResourceManager.GetString("BirthDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Block() As String
        Get
            Return ResourceManager.GetString("Block", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Block_assigned() As String
        Get
            Return ResourceManager.GetString("Block_assigned", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BlockedOrder() As String
        Get
            Return ResourceManager.GetString("BlockedOrder", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Blocks() As String
        Get
            Return ResourceManager.GetString("Blocks", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Blocks_allocated() As String
        Get
            Return ResourceManager.GetString("Blocks_allocated", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BlockSide() As String
        Get
            Return ResourceManager.GetString("BlockSide", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BlocksWithShipsCannotBeDeleted() As String
        Get
            Return ResourceManager.GetString("BlocksWithShipsCannotBeDeleted", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BOL() As String
        Get
            Return ResourceManager.GetString("BOL", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BOM() As String
        Get
            Return ResourceManager.GetString("BOM", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bonded() As String
        Get
            Return ResourceManager.GetString("Bonded", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bottom() As String
        Get
            Return ResourceManager.GetString("Bottom", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Box() As String
        Get
            Return ResourceManager.GetString("Box", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxCode() As String
        Get
            Return ResourceManager.GetString("BoxCode", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxCode2() As String
        Get
            Return ResourceManager.GetString("BoxCode2", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxDefinition() As String
        Get
            Return ResourceManager.GetString("BoxDefinition", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxDoesNotExist() As String
        Get
            Return ResourceManager.GetString("BoxDoesNotExist", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Boxes() As String
        Get
            Return ResourceManager.GetString("Boxes", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesAdding() As String
        Get
            Return ResourceManager.GetString("BoxesAdding", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesAssigned() As String
        Get
            Return ResourceManager.GetString("BoxesAssigned", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesDecreasedByLogistics() As String
        Get
            Return ResourceManager.GetString("BoxesDecreasedByLogistics", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesInSaleOrders() As String
        Get
            Return ResourceManager.GetString("BoxesInSaleOrders", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesInShipments() As String
        Get
            Return ResourceManager.GetString("BoxesInShipments", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesList() As String
        Get
            Return ResourceManager.GetString("BoxesList", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesPending() As String
        Get
            Return ResourceManager.GetString("BoxesPending", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesPendingToBeIncludedInShipment() As String
        Get
            Return ResourceManager.GetString("BoxesPendingToBeIncludedInShipment", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesReceived() As String
        Get
            Return ResourceManager.GetString("BoxesReceived", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesScan() As String
        Get
            Return ResourceManager.GetString("BoxesScan", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxestoPrintaremorethanboxespending() As String
        Get
            Return ResourceManager.GetString("BoxestoPrintaremorethanboxespending", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesTotal() As String
        Get
            Return ResourceManager.GetString("BoxesTotal", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesTracking() As String
        Get
            Return ResourceManager.GetString("BoxesTracking", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxesWillBeVoidedPermanently() As String
        Get
            Return ResourceManager.GetString("BoxesWillBeVoidedPermanently", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxHardgoodsCost() As String
        Get
            Return ResourceManager.GetString("BoxHardgoodsCost", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxHaveNotBeenEnteredIntoInventory() As String
        Get
            Return ResourceManager.GetString("BoxHaveNotBeenEnteredIntoInventory", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxId() As String
        Get
            Return ResourceManager.GetString("BoxId", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxIdNoFound() As String
        Get
            Return ResourceManager.GetString("BoxIdNoFound", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxIsNotRelatedToPicking() As String
        Get
            Return ResourceManager.GetString("BoxIsNotRelatedToPicking", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxMark() As String
        Get
            Return ResourceManager.GetString("BoxMark", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxNotAvailableForPicking() As String
        Get
            Return ResourceManager.GetString("BoxNotAvailableForPicking", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxOnHoldThisBoxWillNotBeMoved() As String
        Get
            Return ResourceManager.GetString("BoxOnHoldThisBoxWillNotBeMoved", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxPrice() As String
        Get
            Return ResourceManager.GetString("BoxPrice", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxRelatedToADifferentPicking() As String
        Get
            Return ResourceManager.GetString("BoxRelatedToADifferentPicking", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxSize() As String
        Get
            Return ResourceManager.GetString("BoxSize", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxSizeQuantities() As String
        Get
            Return ResourceManager.GetString("BoxSizeQuantities", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxType() As String
        Get
            Return ResourceManager.GetString("BoxType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxwasAlreadyPacked() As String
        Get
            Return ResourceManager.GetString("BoxwasAlreadyPacked", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BoxwasAlreadyScanned() As String
        Get
            Return ResourceManager.GetString("BoxwasAlreadyScanned", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Break() As String
        Get
            Return ResourceManager.GetString("Break", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BreakAdjustments() As String
        Get
            Return ResourceManager.GetString("BreakAdjustments", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Breaks() As String
        Get
            Return ResourceManager.GetString("Breaks", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BreakTime() As String
        Get
            Return ResourceManager.GetString("BreakTime", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Buddhist() As String
        Get
            Return ResourceManager.GetString("Buddhist", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bulk() As String
        Get
            Return ResourceManager.GetString("Bulk", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BulkFlower_Access_Error() As String
        Get
            Return ResourceManager.GetString("BulkFlower_Access_Error", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BulkFlower_ErrorProductCode() As String
        Get
            Return ResourceManager.GetString("BulkFlower_ErrorProductCode", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BulkFlower_Nullify() As String
        Get
            Return ResourceManager.GetString("BulkFlower_Nullify", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BulkFlowers() As String
        Get
            Return ResourceManager.GetString("BulkFlowers", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BulkWithSpecification() As String
        Get
            Return ResourceManager.GetString("BulkWithSpecification", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bunch() As String
        Get
            Return ResourceManager.GetString("Bunch", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bunched() As String
        Get
            Return ResourceManager.GetString("Bunched", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BunchedDate() As String
        Get
            Return ResourceManager.GetString("BunchedDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BunchedHour() As String
        Get
            Return ResourceManager.GetString("BunchedHour", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BunchedWeek() As String
        Get
            Return ResourceManager.GetString("BunchedWeek", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bunches() As String
        Get
            Return ResourceManager.GetString("Bunches", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Bunches_Box() As String
        Get
            Return ResourceManager.GetString("Bunches_Box", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BunchesPerBox() As String
        Get
            Return ResourceManager.GetString("BunchesPerBox", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BunchesQuantity() As String
        Get
            Return ResourceManager.GetString("BunchesQuantity", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BunchesRejected() As String
        Get
            Return ResourceManager.GetString("BunchesRejected", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BunchesReportFromCanceledOrders() As String
        Get
            Return ResourceManager.GetString("BunchesReportFromCanceledOrders", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BunchesToProcess() As String
        Get
            Return ResourceManager.GetString("BunchesToProcess", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BunchMaterials() As String
        Get
            Return ResourceManager.GetString("BunchMaterials", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BunchsPerPiece() As String
        Get
            Return ResourceManager.GetString("BunchsPerPiece", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BunchType() As String
        Get
            Return ResourceManager.GetString("BunchType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BusinessPhone() As String
        Get
            Return ResourceManager.GetString("BusinessPhone", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property BusinessUnits() As String
        Get
            Return ResourceManager.GetString("BusinessUnits", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Businnessunitflowers() As String
        Get
            Return ResourceManager.GetString("Businnessunitflowers", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property By() As String
        Get
            Return ResourceManager.GetString("By", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ByItem() As String
        Get
            Return ResourceManager.GetString("ByItem", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ByOrder() As String
        Get
            Return ResourceManager.GetString("ByOrder", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CalculateDate() As String
        Get
            Return ResourceManager.GetString("CalculateDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Caliber() As String
        Get
            Return ResourceManager.GetString("Caliber", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Cancel() As String
        Get
            Return ResourceManager.GetString("Cancel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Cancellation() As String
        Get
            Return ResourceManager.GetString("Cancellation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CannotAddLinesToANonEmpty_Order() As String
        Get
            Return ResourceManager.GetString("CannotAddLinesToANonEmpty Order", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CannotCreateRepeatedShips() As String
        Get
            Return ResourceManager.GetString("CannotCreateRepeatedShips", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Capacity() As String
        Get
            Return ResourceManager.GetString("Capacity", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CardID() As String
        Get
            Return ResourceManager.GetString("CardID", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CardIdEmployee() As String
        Get
            Return ResourceManager.GetString("CardIdEmployee", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CargoAgency() As String
        Get
            Return ResourceManager.GetString("CargoAgency", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Carrier() As String
        Get
            Return ResourceManager.GetString("Carrier", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CarriersDefinition() As String
        Get
            Return ResourceManager.GetString("CarriersDefinition", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CaseSensitive() As String
        Get
            Return ResourceManager.GetString("CaseSensitive", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CatalogProductPermissions() As String
        Get
            Return ResourceManager.GetString("CatalogProductPermissions", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Categories() As String
        Get
            Return ResourceManager.GetString("Categories", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Category() As String
        Get
            Return ResourceManager.GetString("Category", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CategoryFlowerPrices() As String
        Get
            Return ResourceManager.GetString("CategoryFlowerPrices", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CategoryName() As String
        Get
            Return ResourceManager.GetString("CategoryName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Catholic() As String
        Get
            Return ResourceManager.GetString("Catholic", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Cause() As String
        Get
            Return ResourceManager.GetString("Cause", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CauseHasNoValue() As String
        Get
            Return ResourceManager.GetString("CauseHasNoValue", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CauseIsMissing() As String
        Get
            Return ResourceManager.GetString("CauseIsMissing", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CauseLabelHasNoInformation() As String
        Get
            Return ResourceManager.GetString("CauseLabelHasNoInformation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CauseOfReturn() As String
        Get
            Return ResourceManager.GetString("CauseOfReturn", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Cell() As String
        Get
            Return ResourceManager.GetString("Cell", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CentralAuthorizations() As String
        Get
            Return ResourceManager.GetString("CentralAuthorizations", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CENTRALDB() As String
        Get
            Return ResourceManager.GetString("CENTRALDB", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Change() As String
        Get
            Return ResourceManager.GetString("Change", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Changed() As String
        Get
            Return ResourceManager.GetString("Changed", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChangeDates() As String
        Get
            Return ResourceManager.GetString("ChangeDates", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChangedBy() As String
        Get
            Return ResourceManager.GetString("ChangedBy", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChangeDueDate() As String
        Get
            Return ResourceManager.GetString("ChangeDueDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChangePartializations() As String
        Get
            Return ResourceManager.GetString("ChangePartializations", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChangeProducts() As String
        Get
            Return ResourceManager.GetString("ChangeProducts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChangeReason() As String
        Get
            Return ResourceManager.GetString("ChangeReason", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChangeRequestDate() As String
        Get
            Return ResourceManager.GetString("ChangeRequestDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Changes() As String
        Get
            Return ResourceManager.GetString("Changes", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChangesSelectedNotSavedWillBeLost() As String
        Get
            Return ResourceManager.GetString("ChangesSelectedNotSavedWillBeLost", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChangesWillBeLost() As String
        Get
            Return ResourceManager.GetString("ChangesWillBeLost", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChangeType() As String
        Get
            Return ResourceManager.GetString("ChangeType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChargeableWeight() As String
        Get
            Return ResourceManager.GetString("ChargeableWeight", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Charges() As String
        Get
            Return ResourceManager.GetString("Charges", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Chart() As String
        Get
            Return ResourceManager.GetString("Chart", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CheckLines() As String
        Get
            Return ResourceManager.GetString("CheckLines", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CheckSubLines() As String
        Get
            Return ResourceManager.GetString("CheckSubLines", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property chooseApplication() As String
        Get
            Return ResourceManager.GetString("chooseApplication", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChooseFile() As String
        Get
            Return ResourceManager.GetString("ChooseFile", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChooseFlower() As String
        Get
            Return ResourceManager.GetString("ChooseFlower", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChooseFlowerType() As String
        Get
            Return ResourceManager.GetString("ChooseFlowerType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property chooseInstance() As String
        Get
            Return ResourceManager.GetString("chooseInstance", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property chooseRoleOrUser() As String
        Get
            Return ResourceManager.GetString("chooseRoleOrUser", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ChooseZone() As String
        Get
            Return ResourceManager.GetString("ChooseZone", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Christian() As String
        Get
            Return ResourceManager.GetString("Christian", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property City() As String
        Get
            Return ResourceManager.GetString("City", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ClassField() As String
        Get
            Return ResourceManager.GetString("ClassField", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ClassFieldIsRequired() As String
        Get
            Return ResourceManager.GetString("ClassFieldIsRequired", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Classic() As String
        Get
            Return ResourceManager.GetString("Classic", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Classification() As String
        Get
            Return ResourceManager.GetString("Classification", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ClassificationGrade() As String
        Get
            Return ResourceManager.GetString("ClassificationGrade", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ClassificationPerformance() As String
        Get
            Return ResourceManager.GetString("ClassificationPerformance", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ClassificationRules() As String
        Get
            Return ResourceManager.GetString("ClassificationRules", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Classifications() As String
        Get
            Return ResourceManager.GetString("Classifications", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property Clear() As String
        Get
            Return ResourceManager.GetString("Clear", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ClearAll() As String
        Get
            Return ResourceManager.GetString("ClearAll", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ClearCustomers() As String
        Get
            Return ResourceManager.GetString("ClearCustomers", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ClearDates() As String
        Get
            Return ResourceManager.GetString("ClearDates", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ClickPendingOkButtons() As String
        Get
            Return ResourceManager.GetString("ClickPendingOkButtons", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ClickToCreateExcelReport() As String
        Get
            Return ResourceManager.GetString("ClickToCreateExcelReport", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ClickToSeeComments() As String
        Get
            Return ResourceManager.GetString("ClickToSeeComments", resourceCulture)
        End Get
    End Property
    
End Class
