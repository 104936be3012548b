/*
 * One flower line of an output order, linked by OutputOrderId. It carries the flower (type, color,
 * optional variety and grade, and a Flower object), pack unit, units, stems per bunch, price and
 * total stems. Nothing here computes TotalStems, SubTotalAmount, TotalAmount or AdjustmentAmount:
 * they are plain settable values.
 */
using System;
using System.Data.Sql;
using System.Data.SqlClient;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [ScriptService]
    public class OutputOrderLine : BusinessEntity
    {
        public int OutputOrderId { get; set; }
        public int FlowerTypeId { get; set; }
        public int FlowerColorId { get; set; }
        public int? FlowerVarietyId { get; set; }
        public int? FlowerGradeId { get; set; }

        public int? IssuesId { get; set; }
        public JalriNo.Flowers.BusinessEntities.Flower Flower { get; set; }

        public int PackUnit { get; set; }
        public int Units { get; set; }
        public int StemsPerBunch { get; set; }
        public decimal Price { get; set; }
        public int TotalStems { get; set; }
        public DateTime DateCreated { get; set; }

        public decimal SubTotalAmount { get; set; }
        public decimal TotalAmount { get; set; }
        public decimal AdjustmentAmount { get; set; }
        public int? InInventory { get; set; }
    }
}
