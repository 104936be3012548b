/*
 * Tracks produced units against a production planning order line. It holds optional order line,
 * recipe and order line product ids, a unit count, a used reason, stems per bunch, a serial
 * number, primary flower values, the employee who made the units, and flags for whether secondary
 * flower and hardgoods compositions are defined. Every property except the flower list has
 * DataMember and a DatabaseColumn attribute, and the class has no DatabaseTable attribute.
 * Creation is stored three ways (DateCreated, DateTimeCreated and TimeCreated), all non-nullable
 * DateTime values that are set independently.
 */
using System;
using System.Collections.Generic;
using System.Data.Sql;
using System.Data.SqlClient;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using GalviNor.Core;
using GalviNor.Core.Data;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.General.BusinessEntities;
using JalriNo.Hardgoods.BusinessEntities;
using System.Runtime.Serialization;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [ScriptService]
    public class ThinProductionUnitTracking : BusinessEntity
    {
        [DataMember]
        [DatabaseColumn(ColumnName = "OrderLineId", AllowNullValue = true)]
        public int? OrderLineId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "RecipeId", AllowNullValue = true)]
        public int? RecipeId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "OrderLineProductId", AllowNullValue = true)]
        public int? OrderLineProductId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "Units", AllowNullValue = false)]
        public int Units { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "UsedReasonId", AllowNullValue = false)]
        public int UsedReasonId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "DateCreated", AllowNullValue = false)]
        public DateTime DateCreated { get; set; }

        /// <summary>
        /// Non-nullable, unlike the three optional ids above, so each record holds a production
        /// planning order line id, 0 if never set.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "ProductionPlanningOrderLineId", AllowNullValue = false)]
        public int ProductionPlanningOrderLineId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "DateTimeCreated", AllowNullValue = false)]
        public DateTime DateTimeCreated { get; set; }

        /// <summary>
        /// These two are flags only: they say whether a composition is defined and hold none of its
        /// data.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "SecondaryFlowersCompositionDefined", AllowNullValue = false)]
        public bool SecondaryFlowersCompositionDefined { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "HardgoodsCompositionDefined", AllowNullValue = false)]
        public bool HardgoodsCompositionDefined { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "TimeCreated", AllowNullValue = false)]
        public DateTime TimeCreated { get; set; }

        /// <summary>
        /// Kept separately from PrimaryStemsPerBunch further down, and nothing here derives one
        /// value from the other.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "StemsPerBunch", AllowNullValue = false)]
        public int StemsPerBunch { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "SerialNumber", AllowNullValue = true)]
        public string SerialNumber { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "PrimaryFlowerTypeId", AllowNullValue = true)]
        public int PrimaryFlowerTypeId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "PrimaryFlowerColorId", AllowNullValue = true)]
        public int? PrimaryFlowerColorId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "PrimaryStemsPerBunch", AllowNullValue = true)]
        public int PrimaryStemsPerBunch { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "MadeByEmployeeId", AllowNullValue = true)]
        public JalriNo.BusinessEntities.ThinEmployee MadeByEmployee { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "MadeByEmployeeRoleCode", AllowNullValue = true)]
        public int? MadeByEmployeeRoleCode { get; set; }

        /// <summary>
        /// Has no attributes and is not initialized here, so it is null until assigned.
        /// </summary>
        public List<ThinProductionUnitTrackingFlower> ProductionUnitTrackingFlowers { get; set; }
    }
}
