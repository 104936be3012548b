' Exposes localized user-interface text as shared read-only String properties, so callers read
' them straight off the type with no instance. Each getter passes one fixed key, together with the
' shared resourceCulture, to ResourceManager.GetString and returns whatever that lookup yields.
' Nothing is cached here, so every read does a fresh lookup, and a change to resourceCulture shows
' up on the very next access. A key with no entry in the chosen culture, or in any culture it
' falls back to, comes back as Nothing. Each property's name and its key are the same text, except
' HardgoodNotFoundInBOM_PO, whose key holds a slash that an identifier cannot carry.
Partial Public Class JalriNoLocalization

    ''' <summary>
    ''' Reads one string per call. GetString looks up the quoted key starting at resourceCulture,
    ''' walks back through that culture's parent cultures to the neutral resources, and returns the
    ''' first match it finds. Matching is case-sensitive unless the manager is set to ignore case,
    ''' so a resource stored as flowerOutputReportByCompany would not satisfy this key.
    ''' </summary>
    Public Shared ReadOnly Property FlowerOutputReportByCompany() As String
        Get
            Return ResourceManager.GetString("FlowerOutputReportByCompany", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Only the label text comes back. The property takes no number and does no percent formatting,
    ''' so any value shown beside this caption is formatted by whoever reads it.
    ''' </summary>
    Public Shared ReadOnly Property FlowerPercent() As String
        Get
            Return ResourceManager.GetString("FlowerPercent", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' FlowerPrices, like the other getters here, keeps no local copy of the text. If
    ''' resourceCulture is changed between two reads, the same property gives two different strings.
    ''' </summary>
    Public Shared ReadOnly Property FlowerPrices() As String
        Get
            Return ResourceManager.GetString("FlowerPrices", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Suppose a culture's resources lack a FlowerReceiveOrder entry but the neutral resources have
    ''' one. The neutral text is returned rather than Nothing, so a partly translated culture shows
    ''' mixed languages instead of blanks.
    ''' </summary>
    Public Shared ReadOnly Property FlowerReceiveOrder() As String
        Get
            Return ResourceManager.GetString("FlowerReceiveOrder", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Flowers is its own key, not a plural formed from a Flower entry. GetString matches whole
    ''' names only, so no prefix or suffix rule links it to the Flower-prefixed keys around it.
    ''' </summary>
    Public Shared ReadOnly Property Flowers() As String
        Get
            Return ResourceManager.GetString("Flowers", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' FlowersCodesDefinition and FlowersDefinition below are two separate lookups. The shared
    ''' Flowers prefix means nothing to the resource manager, so each needs its own entry in every
    ''' culture that translates it.
    ''' </summary>
    Public Shared ReadOnly Property FlowersCodesDefinition() As String
        Get
            Return ResourceManager.GetString("FlowersCodesDefinition", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FlowersDefinition() As String
        Get
            Return ResourceManager.GetString("FlowersDefinition", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FlowerSeasons() As String
        Get
            Return ResourceManager.GetString("FlowerSeasons", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FlowersFarm() As String
        Get
            Return ResourceManager.GetString("FlowersFarm", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' FlowerShrink sits between FlowersFarm and FlowersProvider because the properties run in
    ''' alphabetical key order without regard to case. Compared in lower case, the letter after
    ''' "flowers" is e, f, h, then p for FlowerSeasons, FlowersFarm, FlowerShrink and
    ''' FlowersProvider. The order has no effect on lookups; it only helps when placing a new
    ''' property.
    ''' </summary>
    Public Shared ReadOnly Property FlowerShrink() As String
        Get
            Return ResourceManager.GetString("FlowerShrink", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' FlowersProvider, like HardgoodsProvider further down, is a fixed caption. No provider object
    ''' or identifier is involved; the text depends only on the key and the culture.
    ''' </summary>
    Public Shared ReadOnly Property FlowersProvider() As String
        Get
            Return ResourceManager.GetString("FlowersProvider", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FlowersShipped() As String
        Get
            Return ResourceManager.GetString("FlowersShipped", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' FlowersShrink and FlowerShrink differ by one letter and are looked up under separate keys.
    ''' Each culture's resources need both entries, and editing the text of one leaves the other
    ''' unchanged.
    ''' </summary>
    Public Shared ReadOnly Property FlowersShrink() As String
        Get
            Return ResourceManager.GetString("FlowersShrink", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' FlowerType and FlowerTypes are singular and plural entries under separate keys, and neither
    ''' is derived from the other. Translating one leaves the other in its earlier language until
    ''' its own entry is added.
    ''' </summary>
    Public Shared ReadOnly Property FlowerType() As String
        Get
            Return ResourceManager.GetString("FlowerType", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' FlowerTypeAreAllowedToConsumerBunch and FlowerTypeIsAllowedToConsumerBunch further on differ
    ''' only by Are versus Is, and each resolves to its own resource. A wording change must be made
    ''' under the exact key the calling screen reads.
    ''' </summary>
    Public Shared ReadOnly Property FlowerTypeAreAllowedToConsumerBunch() As String
        Get
            Return ResourceManager.GetString("FlowerTypeAreAllowedToConsumerBunch", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' FlowerTypeFilters sits between the two allowed-to-consumer-bunch keys only because of
    ''' alphabetical order. Its place in the list changes nothing about the lookup.
    ''' </summary>
    Public Shared ReadOnly Property FlowerTypeFilters() As String
        Get
            Return ResourceManager.GetString("FlowerTypeFilters", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FlowerTypeIsAllowedToConsumerBunch() As String
        Get
            Return ResourceManager.GetString("FlowerTypeIsAllowedToConsumerBunch", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Returns message text only. The property takes no input and performs no validation, so the
    ''' check that a flower type was given is made wherever this text is shown.
    ''' </summary>
    Public Shared ReadOnly Property FlowerTypeRequired() As String
        Get
            Return ResourceManager.GetString("FlowerTypeRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FlowerTypes() As String
        Get
            Return ResourceManager.GetString("FlowerTypes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FlowerVarietyIssues() As String
        Get
            Return ResourceManager.GetString("FlowerVarietyIssues", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The upper-case FM prefix is part of the key exactly as written. Because lookups match case,
    ''' an entry stored as FmBoxes or fmBoxes would leave this property returning Nothing.
    ''' </summary>
    Public Shared ReadOnly Property FMBoxes() As String
        Get
            Return ResourceManager.GetString("FMBoxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FMCost() As String
        Get
            Return ResourceManager.GetString("FMCost", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Food() As String
        Get
            Return ResourceManager.GetString("Food", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Foreign() As String
        Get
            Return ResourceManager.GetString("Foreign", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Forget, Forgotyourpassword and, further down, Ifyouhaveforgottenyourpassword are three
    ''' unrelated keys. The run-together names keep their lower-case interior letters, and the
    ''' resource names must match that casing.
    ''' </summary>
    Public Shared ReadOnly Property Forget() As String
        Get
            Return ResourceManager.GetString("Forget", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Forgotyourpassword() As String
        Get
            Return ResourceManager.GetString("Forgotyourpassword", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Found() As String
        Get
            Return ResourceManager.GetString("Found", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Renaming only the property is harmless, because callers bind to the property name. Changing
    ''' the quoted key without renaming the resource entry makes the getter return Nothing. The
    ''' property name and the key agree only by convention, not by any link in the code.
    ''' </summary>
    Public Shared ReadOnly Property Frecuency() As String
        Get
            Return ResourceManager.GetString("Frecuency", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Freight() As String
        Get
            Return ResourceManager.GetString("Freight", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' FreightCost is looked up as one whole key, not built by joining the Freight and Cost texts.
    ''' Its wording can therefore differ freely from theirs in each language.
    ''' </summary>
    Public Shared ReadOnly Property FreightCost() As String
        Get
            Return ResourceManager.GetString("FreightCost", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Fri and Friday are separate resources. The short day name is whatever was stored under Fri,
    ''' not the first letters of the Friday text, and a culture may translate one without the other.
    ''' </summary>
    Public Shared ReadOnly Property Fri() As String
        Get
            Return ResourceManager.GetString("Fri", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Friday() As String
        Get
            Return ResourceManager.GetString("Friday", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' For a given culture, every read of JalriNoLocalization.From returns the same text. A wording
    ''' change under this short, general key therefore reaches every place that reads it.
    ''' </summary>
    Public Shared ReadOnly Property From() As String
        Get
            Return ResourceManager.GetString("From", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FulFill() As String
        Get
            Return ResourceManager.GetString("FulFill", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Fulfillment, FulfillmentDate and FullfillmentDate (the last with a doubled l) are three
    ''' distinct keys. The two date keys can hold different translations, and removing either
    ''' resource entry makes only its own property return Nothing.
    ''' </summary>
    Public Shared ReadOnly Property Fulfillment() As String
        Get
            Return ResourceManager.GetString("Fulfillment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FulfillmentDate() As String
        Get
            Return ResourceManager.GetString("FulfillmentDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Full() As String
        Get
            Return ResourceManager.GetString("Full", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FullAccess() As String
        Get
            Return ResourceManager.GetString("FullAccess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FullBoxes() As String
        Get
            Return ResourceManager.GetString("FullBoxes", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The three FullEqBoxes keys share a prefix but are independent entries. Their suffixes are
    ''' just part of each name; no sale-order or shipment data is filtered or counted here.
    ''' </summary>
    Public Shared ReadOnly Property FullEqBoxesInSaleOrders() As String
        Get
            Return ResourceManager.GetString("FullEqBoxesInSaleOrders", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FullEqBoxesInShipments() As String
        Get
            Return ResourceManager.GetString("FullEqBoxesInShipments", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FullEqBoxesPendingToBeIncludedInShipment() As String
        Get
            Return ResourceManager.GetString("FullEqBoxesPendingToBeIncludedInShipment", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' FullesInventory follows the FullEqBoxes keys because, ignoring case, "fulles" sorts after
    ''' "fulleq" (q before s). It sorts before "fullfillment" (e before f).
    ''' </summary>
    Public Shared ReadOnly Property FullesInventory() As String
        Get
            Return ResourceManager.GetString("FullesInventory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FullfillmentDate() As String
        Get
            Return ResourceManager.GetString("FullfillmentDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FullName() As String
        Get
            Return ResourceManager.GetString("FullName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FullTime() As String
        Get
            Return ResourceManager.GetString("FullTime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Gender() As String
        Get
            Return ResourceManager.GetString("Gender", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property General() As String
        Get
            Return ResourceManager.GetString("General", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GeneralComments() As String
        Get
            Return ResourceManager.GetString("GeneralComments", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GeneralInformation() As String
        Get
            Return ResourceManager.GetString("GeneralInformation", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The underscores belong to the key. Unlike the slash in HardgoodNotFoundInBOM/PO, an
    ''' underscore is legal in a Visual Basic identifier, so the property name and the key can stay
    ''' identical.
    ''' </summary>
    Public Shared ReadOnly Property Generate_Automatic_Bill() As String
        Get
            Return ResourceManager.GetString("Generate_Automatic_Bill", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The upper-case run CSFI is matched literally. Reading this property creates no file; it only
    ''' yields a caption.
    ''' </summary>
    Public Shared ReadOnly Property GenerateCSFIFile() As String
        Get
            Return ResourceManager.GetString("GenerateCSFIFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GeneratePDF() As String
        Get
            Return ResourceManager.GetString("GeneratePDF", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Generic() As String
        Get
            Return ResourceManager.GetString("Generic", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Generics() As String
        Get
            Return ResourceManager.GetString("Generics", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Despite a name that starts with Get and ends with Failed, this returns text for a message.
    ''' Reading it neither fetches a cost nor reports whether anything failed.
    ''' </summary>
    Public Shared ReadOnly Property GetCostFailed() As String
        Get
            Return ResourceManager.GetString("GetCostFailed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GlobalAge() As String
        Get
            Return ResourceManager.GetString("GlobalAge", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GlobalCompanyCode() As String
        Get
            Return ResourceManager.GetString("GlobalCompanyCode", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Short keys such as Go, Id and Inf are still matched in full. A resource named go, or Go with
    ''' a trailing space, would not be found.
    ''' </summary>
    Public Shared ReadOnly Property Go() As String
        Get
            Return ResourceManager.GetString("Go", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GoalUnits() As String
        Get
            Return ResourceManager.GetString("GoalUnits", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Grade() As String
        Get
            Return ResourceManager.GetString("Grade", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Grades() As String
        Get
            Return ResourceManager.GetString("Grades", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Grams() As String
        Get
            Return ResourceManager.GetString("Grams", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GramsPerBox() As String
        Get
            Return ResourceManager.GetString("GramsPerBox", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' GramsPerBunche is matched character for character against its resource name. The getter
    ''' returns text only, with no weight value or unit conversion attached.
    ''' </summary>
    Public Shared ReadOnly Property GramsPerBunche() As String
        Get
            Return ResourceManager.GetString("GramsPerBunche", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Graphics() As String
        Get
            Return ResourceManager.GetString("Graphics", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' GraphSelectedItems follows Graphics because, compared without case, "graphi" comes before
    ''' "graphs".
    ''' </summary>
    Public Shared ReadOnly Property GraphSelectedItems() As String
        Get
            Return ResourceManager.GetString("GraphSelectedItems", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GreaterThan() As String
        Get
            Return ResourceManager.GetString("GreaterThan", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Greenhouse() As String
        Get
            Return ResourceManager.GetString("Greenhouse", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GrossAmount() As String
        Get
            Return ResourceManager.GetString("GrossAmount", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GrossProfit() As String
        Get
            Return ResourceManager.GetString("GrossProfit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Group() As String
        Get
            Return ResourceManager.GetString("Group", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GroupDispatch() As String
        Get
            Return ResourceManager.GetString("GroupDispatch", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Grouped() As String
        Get
            Return ResourceManager.GetString("Grouped", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GroupingRules() As String
        Get
            Return ResourceManager.GetString("GroupingRules", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GroupNameRequired() As String
        Get
            Return ResourceManager.GetString("GroupNameRequired", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Grower() As String
        Get
            Return ResourceManager.GetString("Grower", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' GuessBoxes, GuessProduct, GuessSlot and Guesstimates are grouped only by spelling.
    ''' Guesstimates sorts last because t follows b, p and s once case is ignored.
    ''' </summary>
    Public Shared ReadOnly Property GuessBoxes() As String
        Get
            Return ResourceManager.GetString("GuessBoxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GuessProduct() As String
        Get
            Return ResourceManager.GetString("GuessProduct", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GuessSlot() As String
        Get
            Return ResourceManager.GetString("GuessSlot", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Guesstimates() As String
        Get
            Return ResourceManager.GetString("Guesstimates", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Half() As String
        Get
            Return ResourceManager.GetString("Half", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Hardgood() As String
        Get
            Return ResourceManager.GetString("Hardgood", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HardgoodCost() As String
        Get
            Return ResourceManager.GetString("HardgoodCost", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HardgoodName() As String
        Get
            Return ResourceManager.GetString("HardgoodName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HardgoodNeeds() As String
        Get
            Return ResourceManager.GetString("HardgoodNeeds", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The key contains a slash, which a Visual Basic identifier cannot hold, so the property is
    ''' named with an underscore while GetString still receives HardgoodNotFoundInBOM/PO. This is
    ''' the one getter here whose key differs from its name. Renaming the property is harmless, but
    ''' the quoted key must keep the slash or the lookup returns Nothing.
    ''' </summary>
    Public Shared ReadOnly Property HardgoodNotFoundInBOM_PO() As String
        Get
            Return ResourceManager.GetString("HardgoodNotFoundInBOM/PO", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' HardgoodNotFoundInMOO has no character that identifiers forbid, so its name and key agree,
    ''' unlike the slash key above. The two messages are unrelated entries.
    ''' </summary>
    Public Shared ReadOnly Property HardgoodNotFoundInMOO() As String
        Get
            Return ResourceManager.GetString("HardgoodNotFoundInMOO", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HardgoodPlanningDate() As String
        Get
            Return ResourceManager.GetString("HardgoodPlanningDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Hardgoods() As String
        Get
            Return ResourceManager.GetString("Hardgoods", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The mixed case in UPCPastedState matters to the lookup. The resource must be stored with
    ''' exactly this spelling and casing.
    ''' </summary>
    Public Shared ReadOnly Property HardgoodsAreNotUPCPastedState() As String
        Get
            Return ResourceManager.GetString("HardgoodsAreNotUPCPastedState", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HardgoodsProvider() As String
        Get
            Return ResourceManager.GetString("HardgoodsProvider", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' HardgoodsShrink parallels FlowersShrink but is its own entry, so translating one does not
    ''' translate the other.
    ''' </summary>
    Public Shared ReadOnly Property HardgoodsShrink() As String
        Get
            Return ResourceManager.GetString("HardgoodsShrink", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HardgoodSubType() As String
        Get
            Return ResourceManager.GetString("HardgoodSubType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HardgoodsWithoutCode() As String
        Get
            Return ResourceManager.GetString("HardgoodsWithoutCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HardgoodType() As String
        Get
            Return ResourceManager.GetString("HardgoodType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HardgoodUseMRP() As String
        Get
            Return ResourceManager.GetString("HardgoodUseMRP", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Harvest() As String
        Get
            Return ResourceManager.GetString("Harvest", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HarvestAreas() As String
        Get
            Return ResourceManager.GetString("HarvestAreas", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Harvested() As String
        Get
            Return ResourceManager.GetString("Harvested", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HarvestedArea() As String
        Get
            Return ResourceManager.GetString("HarvestedArea", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Harvester() As String
        Get
            Return ResourceManager.GetString("Harvester", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HarvestZone() As String
        Get
            Return ResourceManager.GetString("HarvestZone", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' HasBeenDeleted and HasBeenDeletedCorrectly are separate keys. Each returns only its own
    ''' stored text and says nothing about whether any deletion took place.
    ''' </summary>
    Public Shared ReadOnly Property HasBeenDeleted() As String
        Get
            Return ResourceManager.GetString("HasBeenDeleted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HasBeenDeletedCorrectly() As String
        Get
            Return ResourceManager.GetString("HasBeenDeletedCorrectly", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HasBeenSaved() As String
        Get
            Return ResourceManager.GetString("HasBeenSaved", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' HasBeenSavedSuccesfully and HasBeenSavedSuccessfully, one s apart, are separate resources.
    ''' The text a screen shows depends on which property it reads, so both entries must be kept
    ''' translated.
    ''' </summary>
    Public Shared ReadOnly Property HasBeenSavedSuccesfully() As String
        Get
            Return ResourceManager.GetString("HasBeenSavedSuccesfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HasBeenSavedSuccessfully() As String
        Get
            Return ResourceManager.GetString("HasBeenSavedSuccessfully", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Though the name reads like a status check, this property inspects no inventory. For a given
    ''' culture it returns the same message text whatever state the data is in.
    ''' </summary>
    Public Shared ReadOnly Property HasNotAPhysicalInventoryStarted() As String
        Get
            Return ResourceManager.GetString("HasNotAPhysicalInventoryStarted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HasPrintedLabes() As String
        Get
            Return ResourceManager.GetString("HasPrintedLabes", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' HasVendorManagement is a String property, not a Boolean setting. It reports no
    ''' configuration, only the caption stored under that key.
    ''' </summary>
    Public Shared ReadOnly Property HasVendorManagement() As String
        Get
            Return ResourceManager.GetString("HasVendorManagement", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Headquarters() As String
        Get
            Return ResourceManager.GetString("Headquarters", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Height() As String
        Get
            Return ResourceManager.GetString("Height", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Hide() As String
        Get
            Return ResourceManager.GetString("Hide", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HideLines() As String
        Get
            Return ResourceManager.GetString("HideLines", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HideLinesBoxesZero() As String
        Get
            Return ResourceManager.GetString("HideLinesBoxesZero", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HighPriority() As String
        Get
            Return ResourceManager.GetString("HighPriority", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HighSchool() As String
        Get
            Return ResourceManager.GetString("HighSchool", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HistoricInventory() As String
        Get
            Return ResourceManager.GetString("HistoricInventory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property History() As String
        Get
            Return ResourceManager.GetString("History", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HoldAutomatic() As String
        Get
            Return ResourceManager.GetString("HoldAutomatic", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HomeGuide() As String
        Get
            Return ResourceManager.GetString("HomeGuide", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HomePhone() As String
        Get
            Return ResourceManager.GetString("HomePhone", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HomogeneousBeds() As String
        Get
            Return ResourceManager.GetString("HomogeneousBeds", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Hour, Hourly, HourlyIncome and Hours are four separate lookups. The code does no
    ''' pluralising, so choosing between Hour and Hours for a count is left to the reader.
    ''' </summary>
    Public Shared ReadOnly Property Hour() As String
        Get
            Return ResourceManager.GetString("Hour", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HourEntry() As String
        Get
            Return ResourceManager.GetString("HourEntry", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Hourly() As String
        Get
            Return ResourceManager.GetString("Hourly", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HourlyIncome() As String
        Get
            Return ResourceManager.GetString("HourlyIncome", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Hours() As String
        Get
            Return ResourceManager.GetString("Hours", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property House() As String
        Get
            Return ResourceManager.GetString("House", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HumanResources() As String
        Get
            Return ResourceManager.GetString("HumanResources", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HypotheticalService() As String
        Get
            Return ResourceManager.GetString("HypotheticalService", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HypotheticalServiceAmount() As String
        Get
            Return ResourceManager.GetString("HypotheticalServiceAmount", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ICNo ends with a capital N and a lower-case o. With case-sensitive matching, an entry stored
    ''' as ICNO would not be found.
    ''' </summary>
    Public Shared ReadOnly Property ICNo() As String
        Get
            Return ResourceManager.GetString("ICNo", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Id and IdBag share their first letters, but GetString never uses Id as a fallback for IdBag.
    ''' A missing IdBag entry yields Nothing rather than the Id text.
    ''' </summary>
    Public Shared ReadOnly Property Id() As String
        Get
            Return ResourceManager.GetString("Id", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IdBag() As String
        Get
            Return ResourceManager.GetString("IdBag", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Identifier() As String
        Get
            Return ResourceManager.GetString("Identifier", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The key is one long literal split by the &amp; _ continuation. The two constant pieces join
    ''' into one string before the call, and the joined text, not either half, must equal the
    ''' resource name. Rewrapping is fine as long as no character is added or lost at the split.
    ''' </summary>
    Public Shared ReadOnly Property IfYouDeleteTheFlowerYourAlsoDeleteTheColorsGradesAndVarietyRelationshipDoYouWantToContinue() As String
        Get
            Return ResourceManager.GetString("IfYouDeleteTheFlowerYourAlsoDeleteTheColorsGradesAndVarietyRelationshipDoYouWantToCo" & _
                    "ntinue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Ifyouhaveforgottenyourpassword() As String
        Get
            Return ResourceManager.GetString("Ifyouhaveforgottenyourpassword", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IgnoreDateRestrictions() As String
        Get
            Return ResourceManager.GetString("IgnoreDateRestrictions", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' IgnoreDateRestrictionsInfo is a separate entry from IgnoreDateRestrictions above. Reading
    ''' either property changes no date rule; it only supplies text.
    ''' </summary>
    Public Shared ReadOnly Property IgnoreDateRestrictionsInfo() As String
        Get
            Return ResourceManager.GetString("IgnoreDateRestrictionsInfo", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' IMAddress follows IgnoreDateRestrictionsInfo because, ignoring case, "ig" precedes "im". The
    ''' upper-case IM is still part of the exact key.
    ''' </summary>
    Public Shared ReadOnly Property IMAddress() As String
        Get
            Return ResourceManager.GetString("IMAddress", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImageDeleted() As String
        Get
            Return ResourceManager.GetString("ImageDeleted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImmigrationInformation() As String
        Get
            Return ResourceManager.GetString("ImmigrationInformation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImmigrationStatus() As String
        Get
            Return ResourceManager.GetString("ImmigrationStatus", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Import() As String
        Get
            Return ResourceManager.GetString("Import", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImportantAlerts() As String
        Get
            Return ResourceManager.GetString("ImportantAlerts", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Importer() As String
        Get
            Return ResourceManager.GetString("Importer", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImporterDate() As String
        Get
            Return ResourceManager.GetString("ImporterDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImporterGroup() As String
        Get
            Return ResourceManager.GetString("ImporterGroup", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' In_PO comes before Inactivate because keys are compared in lower case, and the underscore
    ''' (0x5F) sits below the letter a (0x61). In_PO and InBOM are unrelated keys despite their
    ''' similar shape.
    ''' </summary>
    Public Shared ReadOnly Property In_PO() As String
        Get
            Return ResourceManager.GetString("In_PO", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Inactivate and Inactive are separate keys. Neither property changes any record's state; each
    ''' only returns text.
    ''' </summary>
    Public Shared ReadOnly Property Inactivate() As String
        Get
            Return ResourceManager.GetString("Inactivate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Inactive() As String
        Get
            Return ResourceManager.GetString("Inactive", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InactiveEmployees() As String
        Get
            Return ResourceManager.GetString("InactiveEmployees", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InactiveHardgood() As String
        Get
            Return ResourceManager.GetString("InactiveHardgood", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' InBOM sorts after the Inactive keys because, ignoring case, "inb" follows "ina". Its
    ''' upper-case BOM must match the resource name exactly.
    ''' </summary>
    Public Shared ReadOnly Property InBOM() As String
        Get
            Return ResourceManager.GetString("InBOM", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Inches() As String
        Get
            Return ResourceManager.GetString("Inches", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IncludeThirdPartyVendors() As String
        Get
            Return ResourceManager.GetString("IncludeThirdPartyVendors", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IncludeVariety() As String
        Get
            Return ResourceManager.GetString("IncludeVariety", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IncorrectDateFormat() As String
        Get
            Return ResourceManager.GetString("IncorrectDateFormat", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IncorrectFormat() As String
        Get
            Return ResourceManager.GetString("IncorrectFormat", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IndirectCost() As String
        Get
            Return ResourceManager.GetString("IndirectCost", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Inf is a three-letter key matched in full. It is not shortened from Information or
    ''' Informative, which have entries of their own.
    ''' </summary>
    Public Shared ReadOnly Property Inf() As String
        Get
            Return ResourceManager.GetString("Inf", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InfoProductRestricted() As String
        Get
            Return ResourceManager.GetString("InfoProductRestricted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Information() As String
        Get
            Return ResourceManager.GetString("Information", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InformationHasBeenSavedSuccessfully() As String
        Get
            Return ResourceManager.GetString("InformationHasBeenSavedSuccessfully", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' InformationHasBeenSavedSuccessfully, InformationHasBeenSuccessfullySaved and
    ''' InformationSaved are three separate entries with the same words in different orders. Each
    ''' must exist in the resources under its exact spelling.
    ''' </summary>
    Public Shared ReadOnly Property InformationHasBeenSuccessfullySaved() As String
        Get
            Return ResourceManager.GetString("InformationHasBeenSuccessfullySaved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InformationSaved() As String
        Get
            Return ResourceManager.GetString("InformationSaved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Informative() As String
        Get
            Return ResourceManager.GetString("Informative", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InheritsCost() As String
        Get
            Return ResourceManager.GetString("InheritsCost", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InitialBoxes() As String
        Get
            Return ResourceManager.GetString("InitialBoxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InjectMaterials() As String
        Get
            Return ResourceManager.GetString("InjectMaterials", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InProcess() As String
        Get
            Return ResourceManager.GetString("InProcess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Insert() As String
        Get
            Return ResourceManager.GetString("Insert", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InsertDataSave() As String
        Get
            Return ResourceManager.GetString("InsertDataSave", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InspectedBoxes() As String
        Get
            Return ResourceManager.GetString("InspectedBoxes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InspectedDate() As String
        Get
            Return ResourceManager.GetString("InspectedDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InspectedType() As String
        Get
            Return ResourceManager.GetString("InspectedType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Inspection() As String
        Get
            Return ResourceManager.GetString("Inspection", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Inspector() As String
        Get
            Return ResourceManager.GetString("Inspector", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InStems() As String
        Get
            Return ResourceManager.GetString("InStems", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Insurance() As String
        Get
            Return ResourceManager.GetString("Insurance", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InsuranceCompany() As String
        Get
            Return ResourceManager.GetString("InsuranceCompany", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Insurances() As String
        Get
            Return ResourceManager.GetString("Insurances", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Insured() As String
        Get
            Return ResourceManager.GetString("Insured", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InteCode() As String
        Get
            Return ResourceManager.GetString("InteCode", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' IntegerExpected supplies message text only; no number is parsed or checked here.
    ''' </summary>
    Public Shared ReadOnly Property IntegerExpected() As String
        Get
            Return ResourceManager.GetString("IntegerExpected", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Integration() As String
        Get
            Return ResourceManager.GetString("Integration", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IntegrationCode() As String
        Get
            Return ResourceManager.GetString("IntegrationCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Intercom() As String
        Get
            Return ResourceManager.GetString("Intercom", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InternalReference() As String
        Get
            Return ResourceManager.GetString("InternalReference", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Interpreted() As String
        Get
            Return ResourceManager.GetString("Interpreted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InterpretedFlowers() As String
        Get
            Return ResourceManager.GetString("InterpretedFlowers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IntervalType() As String
        Get
            Return ResourceManager.GetString("IntervalType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Invalid() As String
        Get
            Return ResourceManager.GetString("Invalid", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Invalid_Email keeps its underscore in both name and key. It is a different entry from the
    ''' bare Invalid key above, not Invalid plus a suffix.
    ''' </summary>
    Public Shared ReadOnly Property Invalid_Email() As String
        Get
            Return ResourceManager.GetString("Invalid_Email", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidBoxSize() As String
        Get
            Return ResourceManager.GetString("InvalidBoxSize", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidCode() As String
        Get
            Return ResourceManager.GetString("InvalidCode", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' InvalidDateBehind and InvalidDateNext take no date, so neither can tell whether a given date
    ''' is too early or too late. Each returns only the stored message.
    ''' </summary>
    Public Shared ReadOnly Property InvalidDateBehind() As String
        Get
            Return ResourceManager.GetString("InvalidDateBehind", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidDateNext() As String
        Get
            Return ResourceManager.GetString("InvalidDateNext", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidEndDate() As String
        Get
            Return ResourceManager.GetString("InvalidEndDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidHardgood() As String
        Get
            Return ResourceManager.GetString("InvalidHardgood", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidInfo() As String
        Get
            Return ResourceManager.GetString("InvalidInfo", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Both InvalidLogInfo keys share a prefix before the underscore, but the part after it is just
    ''' more key text. GetString does not split on underscores or fall back from one entry to the
    ''' other.
    ''' </summary>
    Public Shared ReadOnly Property InvalidLogInfo_ActiveDirectory() As String
        Get
            Return ResourceManager.GetString("InvalidLogInfo_ActiveDirectory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidLogInfo_PleaseTryAgain() As String
        Get
            Return ResourceManager.GetString("InvalidLogInfo_PleaseTryAgain", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidMaxValue() As String
        Get
            Return ResourceManager.GetString("InvalidMaxValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidMinValue() As String
        Get
            Return ResourceManager.GetString("InvalidMinValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidName() As String
        Get
            Return ResourceManager.GetString("InvalidName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidPlanningDate() As String
        Get
            Return ResourceManager.GetString("InvalidPlanningDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidRecipies() As String
        Get
            Return ResourceManager.GetString("InvalidRecipies", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidStartDate() As String
        Get
            Return ResourceManager.GetString("InvalidStartDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidStructureExcel() As String
        Get
            Return ResourceManager.GetString("InvalidStructureExcel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidValue() As String
        Get
            Return ResourceManager.GetString("InvalidValue", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The property takes no week values, so it cannot itself tell whether the from week is larger
    ''' than the to week. It returns the message text alone.
    ''' </summary>
    Public Shared ReadOnly Property InvalidWeekFromIsGreaterThanWeekTo() As String
        Get
            Return ResourceManager.GetString("InvalidWeekFromIsGreaterThanWeekTo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidWeekValue() As String
        Get
            Return ResourceManager.GetString("InvalidWeekValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Inventory() As String
        Get
            Return ResourceManager.GetString("Inventory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InventoryCompletedSuccessfully() As String
        Get
            Return ResourceManager.GetString("InventoryCompletedSuccessfully", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Starting an inventory has separate success and failure texts under different keys. Reading
    ''' either says nothing about whether an inventory actually started.
    ''' </summary>
    Public Shared ReadOnly Property InventoryCouldNotBeStarted() As String
        Get
            Return ResourceManager.GetString("InventoryCouldNotBeStarted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InventoryHasBeenStartedSuccessfully() As String
        Get
            Return ResourceManager.GetString("InventoryHasBeenStartedSuccessfully", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InventoryNotAvailable() As String
        Get
            Return ResourceManager.GetString("InventoryNotAvailable", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InventoryRotationAlert() As String
        Get
            Return ResourceManager.GetString("InventoryRotationAlert", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InventorySaveAndRotation() As String
        Get
            Return ResourceManager.GetString("InventorySaveAndRotation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InventoryStatus() As String
        Get
            Return ResourceManager.GetString("InventoryStatus", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InventoryTransfer() As String
        Get
            Return ResourceManager.GetString("InventoryTransfer", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InventoryTransferList() As String
        Get
            Return ResourceManager.GetString("InventoryTransferList", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The digits and the underscore are part of the key and must match the resource name exactly.
    ''' The getter attaches no error number to the returned text beyond what the stored string
    ''' itself contains.
    ''' </summary>
    Public Shared ReadOnly Property Invocationerror_Code7124() As String
        Get
            Return ResourceManager.GetString("Invocationerror_Code7124", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Invoice() As String
        Get
            Return ResourceManager.GetString("Invoice", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvoiceCancelation() As String
        Get
            Return ResourceManager.GetString("InvoiceCancelation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvoiceDate() As String
        Get
            Return ResourceManager.GetString("InvoiceDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvoiceNro() As String
        Get
            Return ResourceManager.GetString("InvoiceNro", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Invoicing() As String
        Get
            Return ResourceManager.GetString("Invoicing", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvoicingCostAnalysis() As String
        Get
            Return ResourceManager.GetString("InvoicingCostAnalysis", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Despite the Is prefix, this property and the other Is-named ones below are String captions,
    ''' not Boolean tests. Each read just returns the text stored under its key.
    ''' </summary>
    Public Shared ReadOnly Property IsAlreadyAdded() As String
        Get
            Return ResourceManager.GetString("IsAlreadyAdded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsAlreadyUnderPhysicalInventoryProcess() As String
        Get
            Return ResourceManager.GetString("IsAlreadyUnderPhysicalInventoryProcess", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsAssorted() As String
        Get
            Return ResourceManager.GetString("IsAssorted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsBonded() As String
        Get
            Return ResourceManager.GetString("IsBonded", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsDefinedInOtherProduct() As String
        Get
            Return ResourceManager.GetString("IsDefinedInOtherProduct", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' IsEmpty takes no argument and checks no value. It returns the string stored under the
    ''' IsEmpty key, whatever that string holds.
    ''' </summary>
    Public Shared ReadOnly Property IsEmpty() As String
        Get
            Return ResourceManager.GetString("IsEmpty", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Islamic sits between IsEmpty and IsNecessaryAddCountry because, ignoring case, "isl" falls
    ''' between "ise" and "isn".
    ''' </summary>
    Public Shared ReadOnly Property Islamic() As String
        Get
            Return ResourceManager.GetString("Islamic", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsNecessaryAddCountry() As String
        Get
            Return ResourceManager.GetString("IsNecessaryAddCountry", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsNotBeenStarted() As String
        Get
            Return ResourceManager.GetString("IsNotBeenStarted", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsoCountries() As String
        Get
            Return ResourceManager.GetString("IsoCountries", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsPartner() As String
        Get
            Return ResourceManager.GetString("IsPartner", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsRealOrder() As String
        Get
            Return ResourceManager.GetString("IsRealOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsRequest() As String
        Get
            Return ResourceManager.GetString("IsRequest", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' IsRequired_Female and IsRequired_Male are parallel entries told apart only by the suffix
    ''' after the underscore. The code picks neither automatically, so whoever reads them chooses
    ''' the one that fits.
    ''' </summary>
    Public Shared ReadOnly Property IsRequired_Female() As String
        Get
            Return ResourceManager.GetString("IsRequired_Female", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsRequired_Male() As String
        Get
            Return ResourceManager.GetString("IsRequired_Male", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' IsSpecific_Female is looked up on its own, and GetString does no fallback between the
    ''' _Female and _Male forms of any key. Each form present in the resources is read through its
    ''' own property.
    ''' </summary>
    Public Shared ReadOnly Property IsSpecific_Female() As String
        Get
            Return ResourceManager.GetString("IsSpecific_Female", resourceCulture)
        End Get
    End Property

End Class
