/*
 * Holds one stem estimate for a flower type and color, with optional grade, variety, customer,
 * week references and estimated date, as a plain BusinessEntity subclass with no attributes.
 */
using System;
using System.Data.Sql;
using System.Data.SqlClient;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.PostHarvest.BusinessEntities
{
  public class FarmHarvestEstimate : BusinessEntity
    {
      public int FarmHarvestFlowerEstimateId { get; set; }
      public int? EstimateWeekId { get; set; }
      public DateTime? EstimatedDate { get; set; }
      public int? EstimationWeekId { get; set; }
      public int? CustomerId { get; set; }
      public int FlowerTypeId { get; set; }
      public int? FlowerGradeId { get; set; }
      public int FlowerColorId { get; set; }
      public int? FlowerVarietyId { get; set; }
      /// <summary>
      /// Stems is a double, unlike the int stem counts elsewhere in this namespace, so it can hold
      /// fractional values.
      /// </summary>
      public double Stems { get; set; }
      public DateTime DateCreated { get; set; }
    }
}
