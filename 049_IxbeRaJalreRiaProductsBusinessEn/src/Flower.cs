/*
 * Describes one flower row of the SI_REGFLOR table as a data-contract object, so the same instance
 * can be filled from the database and serialized. Most properties pair a DatabaseColumn attribute
 * naming the source column with a DataMember attribute, and every mapped column allows null. The
 * codes come as a primary flower/color pair, three numbered flower/color pairs, and three variety
 * condition/number pairs.
 */
using IxbeRa.JalreRia.Flowers.BusinessEntities;
using GalviNor.Core.Data;
using System;
using System.Runtime.Serialization;

namespace IxbeRa.JalreRia.Products.BusinessEntities
{
    [DataContract]
    [DatabaseTable(Name="SI_REGFLOR")]
    public class Flower
    {
        /// <summary>
        /// Nullable, so a row with no length stays null instead of reading as 0.
        /// </summary>
        [DatabaseColumn(ColumnName = "longitud", AllowNullValue = true)]
        [DataMember]
        public Nullable<Int32> StemLength { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "codflorp", AllowNullValue = true)]
        public string FlowerCode { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "codcolorp", AllowNullValue = true)]
        public string FlowerColorCode { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "codflor1", AllowNullValue = true)]
        public string FlowerCode1 { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "codcolor1", AllowNullValue = true)]
        public string FlowerColorCode1 { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "codflor2", AllowNullValue = true)]
        public string FlowerCode2 { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "codcolor2", AllowNullValue = true)]
        public string FlowerColorCode2 { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "codflor3", AllowNullValue = true)]
        public string FlowerCode3 { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "codcolor3", AllowNullValue = true)]
        public string FlowerColorCode3 { get; set; }

        /// <summary>
        /// Each numbered variety slot is a condition/number pair: slot 1 here goes with
        /// FlowerVariety1 below, and slots 2 and 3 follow the same pattern.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "varcolcon1", AllowNullValue = true)]
        public string FlowerVarietyCondition1 { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "varcolnum1", AllowNullValue = true)]
        public string FlowerVariety1 { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "varcolcon2", AllowNullValue = true)]
        public string FlowerVarietyCondition2 { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "varcolnum2", AllowNullValue = true)]
        public string FlowerVariety2 { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "varcolcon3", AllowNullValue = true)]
        public string FlowerVarietyCondition3 { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "varcolnum3", AllowNullValue = true)]
        public string FlowerVariety3 { get; set; }

        /// <summary>
        /// Has no DatabaseColumn, so it is serialized but not tied to any SI_REGFLOR column.
        /// </summary>
        [DataMember]
        public FlowerSpecification Specification { get; set; }
    }
}
