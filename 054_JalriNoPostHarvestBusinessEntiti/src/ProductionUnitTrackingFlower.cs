/*
 * Describes one flower line of a production unit tracking record: the parent tracking id, the
 * stems per bunch, a primary flag, a creation date and two text fields, plus a ThinFlowerComponent
 * reference. The thin class holds every member, and the full class adds none.
 */
using System;
using JalriNo.Common.BusinessEntities;
using System.Runtime.Serialization;
using GalviNor.Core.Data;
using JalriNo.General.BusinessEntities;
using JalriNo.Hardgoods.BusinessEntities;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.BusinessEntities;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [ScriptService()]
    public class ThinProductionUnitTrackingFlower : BusinessEntity
    {
        /// <summary>
        /// Links the line to its parent tracking record, and the column is marked non-null.
        /// </summary>
        [DatabaseColumn(ColumnName = "ProductionUnitTrackingId", AllowNullValue=false)]
        [DataMember]
        public int ProductionUnitTrackingId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "StemsPerBunch", AllowNullValue=false)]
        public int StemsPerBunch { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "IsPrimary", AllowNullValue=false)]
        public bool IsPrimary { get; set; }

        [DatabaseColumn(ColumnName = "DateCreated", AllowNullValue = true)]
        [DataMember]
        public DateTime DateCreated { get; set; }

        [DatabaseColumn(ColumnName = "Composition", AllowNullValue = true)]
        [DataMember]
        public string Composition { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "manufacturing", AllowNullValue = true)]
        public string manufacturing { get; set; }

        /// <summary>
        /// A public field rather than a property, with neither a DatabaseColumn nor a DataMember
        /// attribute.
        /// </summary>
        public ThinFlowerComponent Flower;
    }

    /// <summary>
    /// Adds no members, so it has the same shape as the thin class.
    /// </summary>
    [Serializable]
    [ScriptService()]
    public class ProductionUnitTrackingFlower : ThinProductionUnitTrackingFlower
    {

    }
}
