/*
 * Defines an inventory record that the GalviNor data attributes map onto the dbo.tblInventoryItems
 * table, keyed by InventoryItemId. Every mapped column is declared non-nullable, and only members
 * marked DataMember take part in data-contract serialization.
 */
namespace JalriNo.SupplyChain.BusinessEntities
{
    using GalviNor.Core.Data;
    using System.Runtime.Serialization;
    using System;

    [DataContract]
    [DatabaseTable (Schema = "dbo", Name="tblInventoryItems", PrimaryKey = "InventoryItemId")]
    public class InventoryItem
    {
        #region Properties 
        /// <summary>
        /// String key column, which the table attribute names as the primary key.
        /// </summary>
        [DatabaseColumn (ColumnName = "InventoryItemId", AllowNullValue = false)]
        [DataMember]
        public string InventoryItemId { get; set; }
        
        [DatabaseColumn (ColumnName = "SequenceNumber", AllowNullValue = false)]
        [DataMember]
        public long SequenceNumber { get; set; }
        
        [DatabaseColumn (ColumnName = "Identifier", AllowNullValue = false)]
        [DataMember]
        public string Identifier { get; set; }
        
        /// <summary>
        /// Decimal rather than integer, so a pack quantity can hold fractions such as 0.5.
        /// </summary>
        [DatabaseColumn (ColumnName = "Pack", AllowNullValue = false)]
        [DataMember]
        public decimal Pack { get; set; }
        
        [DatabaseColumn (ColumnName = "DateCreated", AllowNullValue = false)]
        [DataMember]
        public DateTime DateCreated { get; set; }
        
        [DatabaseColumn (ColumnName = "ContainerCode", AllowNullValue = false)]
        [DataMember]
        public string ContainerCode { get; set; }
        #endregion Properties 
    }
}
