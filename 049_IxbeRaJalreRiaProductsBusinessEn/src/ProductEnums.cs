using System.Linq;

using GalviNor.Core.Data;

namespace IxbeRa.JalreRia.Products.BusinessEntities
{
    public enum ProductStructureType 
    {
        /// <summary>
        /// This is the normal structure.
        /// </summary>
        CsfiNewStructure=0,
        /// <summary>
        /// This entity comes from the Bridezo system.
        /// </summary>
        Bridezo=1,
        Composite=2,
        Standard=3,
        Multiple=4,
        Single=5,
        CorporateOutputFormat=6
    }

    public enum ProductUnitOfMeasure
    {
        /// <summary>
        /// Zero is the default value, so an unset unit reads as Stems.
        /// </summary>
        Stems = 0,
        Bunches=1,
        Gramms=2,
        Boxes=3,
        Single=4
    }

    public enum HardgoodType
    {
        Sleeve=0,
        /// <summary>
        /// Values continue from Sleeve=0, so inserting a member shifts every value after it.
        /// </summary>
        Food,
        Pick,
        UPCLabel,
        ShippingLabel,
        Product,
        Other,
        Bridezo,
        Label,
        MISC,
        Upc
    }

}
