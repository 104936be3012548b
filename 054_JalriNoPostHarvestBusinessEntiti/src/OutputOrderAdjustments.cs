/*
 * One adjustment on an output order, linked by OutputOrderId, with a type, a name and a mode
 * provider type, plus two decimals, Value and Amount. OutputOrder keeps these in its
 * OutputOrderAdjustments list.
 */
using System;
using System.Data.Sql;
using System.Data.SqlClient;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using JalriNo.General.BusinessEntities;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [ScriptService]
    public class OutputOrderAdjustments : BusinessEntity
    {
        public int OutputOrderId { get; set; }
        public int AdjustmentTypeId { get; set; }
        public string AdjustmentName { get; set; }
        public int AdjustmentModeProviderTypeId { get; set; }
        public decimal Value { get; set; }
        public decimal Amount { get; set; }
    }
}
