/*
 * Represents a row of dbo.tblFarmHarvestZones, keyed by FarmHarvestZoneId, with a code, name,
 * facility, block, variety, employee, harvest date, ship code, plant count, integration code and
 * block side. The constructor gives FarmHarvestBlock and Employee new empty objects, so a fresh
 * zone can have their members read without a null reference. Those two object properties and
 * FlowerVarietyStandardCodeId carry no DataMember or DatabaseColumn attribute. The attributed
 * scalar ids FarmHarvestBlockId and EmployeeId sit beside them.
 */
using System;
using System.Runtime.Serialization;

using GalviNor.Core.Data;

using JalriNo.Common.BusinessEntities;
using System.Web.Script.Services;
using JalriNo.General.BusinessEntities;
using JalriNo.BusinessEntities;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [ScriptService]
    [DataContract]
    [DatabaseTable(Schema = "dbo", Name = "tblFarmHarvestZones", PrimaryKey = "FarmHarvestZoneId")]
    public class FarmHarvestZone : BusinessEntity
    {
        public FarmHarvestZone()
        {
            // Nothing here copies FarmHarvestBlockId or EmployeeId into these objects, so the ids
            // and the nested objects are set independently.
            FarmHarvestBlock = new ThinFarmHarvestBlocks();
            Employee = new ThinEmployee();
        }

        public ThinFarmHarvestBlocks FarmHarvestBlock { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "FacilityId", AllowNullValue = false)]
        public int? FacilityId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Code", AllowNullValue = false)]
        public string Code { get; set; }
        
        [DataMember]
        [DatabaseColumn(ColumnName = "Name", AllowNullValue = false)]
        public string Name { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "DateCreated", AllowNullValue = false)]
        public DateTime DateCreated { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "FlowerVarietyId", AllowNullValue = true)]
        public int? FlowerVarietyId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "EmployeeId", AllowNullValue = true)]
        public int? EmployeeId { get; set; }

        public ThinEmployee Employee { get; set; }  

        [DataMember]
        [DatabaseColumn(ColumnName = "DateHarvested", AllowNullValue = true)]
        public DateTime? DateHarvested { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "ShipCode", AllowNullValue = true)]
        public string ShipCode { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "NumberOfPlants", AllowNullValue = true)]
        public int? NumberOfPlants { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "IntegrationCode", AllowNullValue = true)]
        public string IntegrationCode { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "BlockSide", AllowNullValue = true)]
        public string BlockSide { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "FarmHarvestBlockId", AllowNullValue = false)]
        public int? FarmHarvestBlockId { get; set; }

        public int? FlowerVarietyStandardCodeId { get; set; }
    }
}
