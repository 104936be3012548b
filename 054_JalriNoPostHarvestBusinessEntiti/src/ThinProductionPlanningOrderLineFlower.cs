/*
 * Maps one flower line of a production planning order line to
 * dbo.tblProductionPlanningOrderLinesFlowers, keyed by OrderLineProductionPlanningFlowerId. It
 * records the flower type and color, an optional grade and variety, a stem count, primary and
 * built-in flags, and audit fields for who created or changed the row and when.
 */
using System;
using GalviNor.Core.Data;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.PostHarvest.BusinessEntities
{
    /// <summary>
    /// Sets PrimaryKeyAuto to false, unlike the other tables here, which leave it unset.
    /// </summary>
    [Serializable]
    [DatabaseTable(Schema = "dbo", Name = "tblProductionPlanningOrderLinesFlowers", PrimaryKey = "OrderLineProductionPlanningFlowerId", PrimaryKeyAuto=false)]
    public class ThinProductionPlanningOrderLineFlower : BusinessEntity
    {
        /// <summary>
        /// Ties this flower line to its parent planning order line.
        /// </summary>
        [DatabaseColumn(ColumnName = "ProductionPlanningOrderLineId", AllowNullValue = false)]
        public int ProductionPlanningOrderLineId { get; set; }

        [DatabaseColumn(ColumnName = "IsPrimary", AllowNullValue = false)]
        public bool IsPrimary { get; set; }

        [DatabaseColumn(ColumnName = "Code", AllowNullValue = true)]
        public string Code { get; set; }

        [DatabaseColumn(ColumnName = "FlowerTypeId", AllowNullValue = false)]
        public int FlowerTypeId { get; set; }

        /// <summary>
        /// Grade and variety are nullable ints that match their nullable columns, while type and
        /// color are required.
        /// </summary>
        [DatabaseColumn(ColumnName = "FlowerGradeId", AllowNullValue = true)]
        public int? FlowerGradeId { get; set; }

        [DatabaseColumn(ColumnName = "FlowerColorId", AllowNullValue = false)]
        public int FlowerColorId { get; set; }

        [DatabaseColumn(ColumnName = "FlowerVarietyId", AllowNullValue = true)]
        public int? FlowerVarietyId { get; set; }

        [DatabaseColumn(ColumnName = "Stems", AllowNullValue = false)]
        public int Stems { get; set; }

        [DatabaseColumn(ColumnName = "DateCreated", AllowNullValue = false)]
        public DateTime DateCreated { get; set; }

        [DatabaseColumn(ColumnName = "CreatedBy", AllowNullValue = false)]
        public string CreatedBy { get; set; }

        [DatabaseColumn(ColumnName = "ModifiedBy", AllowNullValue = true)]
        public string ModifiedBy { get; set; }

        [DatabaseColumn(ColumnName = "DateModified", AllowNullValue = true)]
        public DateTime DateModified { get; set; }

        [DatabaseColumn(ColumnName = "IsBuiltIn",AllowNullValue=false)]
        public bool IsBuiltIn { get; set; }
    }
}
