/*
 * Extends Hardgood with the recipe and sequence numbers it is stored under in SI_REGRECI, both
 * marked as not allowing null, plus a quantity and extra properties.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using GalviNor.Core.Data;

namespace IxbeRa.JalreRia.Products.BusinessEntities
{
    [DatabaseTable(Name = "SI_REGRECI", PrimaryKey = "")]
    [DataContract]
    public class HardgoodComponent : Hardgood
    {
        [DataMember]
        [DatabaseColumn(ColumnName = "numreceta", AllowNullValue = false)]
        public string RecipeSequenceNumber { get; set; }

        [DatabaseColumn(ColumnName = "flowernu", AllowNullValue = false)]
        [DataMember]
        public string SequenceNumber { get; set; }

        [DataMember]
        public int Quantity { get; set; }

        /// <summary>
        /// Has no DataMember, so the data contract leaves it out when serializing.
        /// </summary>
        public List<SpecialComment> ExtendedProperties { get; set; }
    }
}
