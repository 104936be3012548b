/*
 * Models one box line of an order from SI_PEDIDOS: its size code, units per box, flower and
 * variety codes, UPC label texts and comments. The Products list and StructureType have no column
 * attribute, so they are not tied to the table and must be filled by other code or through the
 * data contract. BoxSizeCode and UnitsPerBox are the only columns marked as not allowing null.
 */
using GalviNor.Core.Data;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace IxbeRa.JalreRia.Products.BusinessEntities
{
    [DatabaseTable(Name = "SI_PEDIDOS")]
    [DataContract]
    public class ProductBox
    {
        /// <summary>
        /// StructureType starts with no value, and Products starts empty so products can be
        /// appended right away.
        /// </summary>
        public ProductBox()
        {
            this.StructureType = null;
            this.Products = new List<Product>();
        }

        /// <summary>
        /// Nullable, so callers must check HasValue before reading Value, or
        /// InvalidOperationException is thrown.
        /// </summary>
        [DataMember]
        public Nullable<ProductStructureType> StructureType { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "TipCaja", AllowNullValue = false)]
        public string BoxSizeCode { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "UnitPorCaj", AllowNullValue = false)]
        public int UnitsPerBox { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Flor", AllowNullValue = true)]
        public string FlowerCode { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Variedad", AllowNullValue = true)]
        public string VarietyCode { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Ccod", AllowNullValue = true)]
        public string CcodCode { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "upc", AllowNullValue = true)]
        public string UPC { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "slot", AllowNullValue = true)]
        public string Slot { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "nombre", AllowNullValue = true)]
        public string Name { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "nombre", AllowNullValue = true)]
        public string UpcName { get; set; }

        /// <summary>
        /// The infor1 to infor3 columns fill PullDate, RetailPrice and UPCText, the same properties
        /// Product fills from Texto1 to Texto3.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "infor1", AllowNullValue = true)]
        public string PullDate { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "infor2", AllowNullValue = true)]
        public string RetailPrice { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "infor3", AllowNullValue = true)]
        public string UPCText { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "descrip", AllowNullValue = true)]
        public string Comments { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "COMCCOD", AllowNullValue = true)]
        public string ComCcod { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "ENTALLOS", AllowNullValue = true)]
        public string AsStems { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Id_Pedido", AllowNullValue = true)]
        public int OrderId { get; set; }

        [DataMember]
        public List<Product> Products { get; set; }
    }
}
