/*
 * Extends ThinProductionOrderBatch with batchLines, a list of ProductionOrderBatchLine objects.
 * The constructor starts the list empty, so lines can be added to a new batch without a null
 * check, and the list has no column attribute.
 */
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
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [ScriptService]
    public class ProductionOrderBatch : ThinProductionOrderBatch
    {
        public ProductionOrderBatch()
        {
            batchLines = new List<ProductionOrderBatchLine>();
        }

        public List<ProductionOrderBatchLine> batchLines { get; set; }
    }
}
