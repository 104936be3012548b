/*
 * Describes one hardgood line of a production unit tracking record: a quantity per bunch mapped to
 * a column, and a ThinHardgoodComponent reference. The full class adds nothing.
 */
using System;
using JalriNo.Common.BusinessEntities;
using GalviNor.Core.Data;
using System.Web.Script.Services;
using System.Runtime.Serialization;
using JalriNo.Hardgoods.BusinessEntities;
using JalriNo.General.BusinessEntities;
using JalriNo.BusinessEntities;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [ScriptService()]
    public class ThinProductionUnitTrackingHardgood : BusinessEntity
    {
        [DataMember]
        [DatabaseColumn(ColumnName = "QuantityPerBunch", AllowNullValue = false)]
        public int QuantityPerBunch { get; set; }

        /// <summary>
        /// A plain field with no mapping attribute.
        /// </summary>
        public ThinHardgoodComponent Hardgood;
    }

    [Serializable]
    [ScriptService()]
    public class ProductionUnitTrackingHardgood : ThinProductionUnitTrackingHardgood
    {

    }
}
