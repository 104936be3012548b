/*
 * Describes how a flower variety is packed at harvest reception, through a pack code, a pack unit
 * and a count of units per box. Class attributes name table
 * dbo.tblFarmHarvestReceptionProductPacking and primary key FarmHarvestReceptionProductPackingId.
 * Each property is a DataMember whose DatabaseColumn attribute names its column and sets
 * AllowNullValue to false.
 */
using System;
using System.Runtime.Serialization;

using GalviNor.Core.Data;

using JalriNo.Common.BusinessEntities;
using System.Web.Script.Services;
using JalriNo.General.BusinessEntities;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [ScriptService]
    [DataContract]
    [DatabaseTable(Schema = "dbo", Name = "tblFarmHarvestReceptionProductPacking", PrimaryKey = "FarmHarvestReceptionProductPackingId")]
    public class FarmHarvestReceptionProductPacking : BusinessEntity
    {
        [DataMember]
        [DatabaseColumn(ColumnName = "FlowerVarietyId", AllowNullValue = false)]
        public int FlowerVarietyId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "FarmHarvestReceptionPackCode", AllowNullValue = false)]
        public string FarmHarvestReceptionPackCode { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "PackUnit", AllowNullValue = false)]
        public int PackUnit { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "UnitsPerBox", AllowNullValue = false)]
        public int UnitsPerBox { get; set; }

    }
}
