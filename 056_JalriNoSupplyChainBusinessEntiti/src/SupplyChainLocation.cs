/*
 * Describes a supply-chain location mapped to dbo.tblSupplyChainLocations. The class supports
 * data-contract serialization and, through Serializable, field-based runtime serialization. It
 * extends BusinessEntity with a name and creation audit columns.
 */
namespace JalriNo.SupplyChain.BusinessEntities
{
    using GalviNor.Core.Data;
    using System.Runtime.Serialization;
    using System;
	using JalriNo.Common.BusinessEntities;

    [Serializable()]
    [DataContract]
    [DatabaseTable (Schema = "dbo", Name="tblSupplyChainLocations", PrimaryKey = "SupplyChainLocationId")]
    public class SupplyChainLocation : BusinessEntity
    {
        #region Properties 
        /// <summary>
        /// This is the only column here mapped with AllowNullValue true, so a location can be saved
        /// without this identifier.
        /// </summary>
        [DatabaseColumn (ColumnName = "SupplyChainLocationUniqueIdentifier", AllowNullValue = true)]
        [DataMember]
        public string SupplyChainLocationUniqueIdentifier { get; set; }
        
        [DatabaseColumn (ColumnName = "Name", AllowNullValue = false)]
        [DataMember]
        public string Name { get; set; }
        
        [DatabaseColumn (ColumnName = "DateCreated", AllowNullValue = false)]
        [DataMember]
        public DateTime DateCreated { get; set; }
        
        [DatabaseColumn (ColumnName = "CreatedBy", AllowNullValue = false)]
        [DataMember]
        public string CreatedBy { get; set; }
        #endregion Properties 
    }
}
