/*
 * Holds the scalar columns of a batch line: the parent ProductionOrderBatchId, an optional block
 * code, and created and modified stamps, each with DataMember and DatabaseColumn attributes.
 * ProductionOrderBatchLine derives from it and adds the product list, and
 * OrderLinesProductionProduct refers back to it through ProductionOrderBatchLineId.
 */
using System;
using System.Runtime.Serialization;
using JalriNo.Common.BusinessEntities;
using GalviNor.Core.Data;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [ScriptService]
    public class ThinProductionOrderBatchLine : BusinessEntity
    {
        [DataMember]
        [DatabaseColumn(ColumnName = "ProductionOrderBatchId", AllowNullValue = false)]
        public int ProductionOrderBatchId { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "BlockCode", AllowNullValue = true)]
        public string BlockCode { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "DateCreated", AllowNullValue = false)]
        public DateTime DateCreated { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "DateModified", AllowNullValue = true)]
        public DateTime? DateModified { get; set; }

        [DataMember]
        [DatabaseColumn(ColumnName = "ModifiedBy", AllowNullValue = true)]
        public string ModifiedBy { get; set; }
    }
}
