/*
 * Extends ThinProductionOrderBatchLine with productionProducts, the OrderLinesProductionProduct
 * rows that point to this line. The constructor starts the list empty. ProductionOrderBatch holds
 * these lines in batchLines, which gives a batch, then its lines, then their products.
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
    public class ProductionOrderBatchLine : ThinProductionOrderBatchLine
    {
        public ProductionOrderBatchLine()
        {
            productionProducts = new List<OrderLinesProductionProduct>();
        }

        public List<OrderLinesProductionProduct> productionProducts { get; set; }
       
    }
}
