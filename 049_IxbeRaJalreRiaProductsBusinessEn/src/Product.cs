/*
 * Represents one recipe row in SI_REGRECI, with bunch packing figures, UPC label texts and order
 * linkage mapped to columns. The flower, hardgood and special-comment lists and the unit of
 * measure have no column attribute, so they travel only through the data contract and must be
 * filled separately. The constructor creates the three lists so callers can add to them at once.
 */
using GalviNor.Core.Data;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace IxbeRa.JalreRia.Products.BusinessEntities
{
    [DatabaseTable(Name = "SI_REGRECI", PrimaryKey = "")]
    [DataContract]
    public class Product
    {
        /// <summary>
        /// Starting each list empty instead of null lets code call Add or iterate on a new Product
        /// without null checks.
        /// </summary>
        public Product()
        {
            this.Flowers = new List<FlowerComponent>();
            this.Hardgoods = new List<HardgoodComponent>();
            this.SpecialComments = new List<SpecialComment>();
        }

        /// <summary>
        /// The only column here marked as not allowing null; the table attribute gives an empty
        /// primary key.
        /// </summary>
        [DatabaseColumn(ColumnName = "NumReceta", AllowNullValue = false)]
        [DataMember]
        public string SequenceNumber { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "RamoxCaja", AllowNullValue = true)]
        public Nullable<Int32> UnitsPerBox { get; set; }

        [DataMember]
        public ProductUnitOfMeasure UnitOfMeasure { get; set; }

        [DatabaseColumn(ColumnName = "TalloxRamo", AllowNullValue = true)]
        [DataMember]
        public Nullable<Int32> StemsPerUnit { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "GramoxRamo", AllowNullValue = true)]
        public Nullable<Int32> GramsPerUnit { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Upc", AllowNullValue = true)]
        public string Upc { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Nombre", AllowNullValue = true)]
        public string Name { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Nombre", AllowNullValue = true)]
        public string UpcName { get; set; }

        [DatabaseColumn(ColumnName = "ControlReceta", AllowNullValue = true)]
        [DataMember]
        public Nullable<Int32> ControlNumber { get; set; }

        /// <summary>
        /// The free-text columns Texto1 to Texto3 are exposed as PullDate, RetailPrice and UPCText.
        /// </summary>
        [DatabaseColumn(ColumnName = "Texto1", AllowNullValue = true)]
        [DataMember]
        public string PullDate { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Texto2", AllowNullValue = true)]
        public string RetailPrice { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Texto3", AllowNullValue = true)]
        public string UPCText { get; set; }

        /// <summary>
        /// A plain Int32 rather than a nullable one, so an instance whose value was never set holds
        /// 0.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "Id_Pedido", AllowNullValue = true)]
        public Int32 OrderId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Id_RegReci", AllowNullValue = true)]
        public Int32 BunchId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Item", AllowNullValue = true)]
        public string LineNumber { get; set; }

        [DataMember]
        public List<SpecialComment> SpecialComments { get; set; }

        [DataMember]
        public List<FlowerComponent> Flowers { get; set; }

        [DataMember]
        public List<HardgoodComponent> Hardgoods { get; set; }
    }
}
