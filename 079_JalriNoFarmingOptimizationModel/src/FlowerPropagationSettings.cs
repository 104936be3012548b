/*
 * Holds propagation limits for one facility, variety and generation, and runs no checks of its
 * own.
 */
using System;
 
namespace JalriNo.Farming.OptimizationModel {
  public class FlowerPropagationSettings {
    public int FacilityId { get; set; }
    public int FlowerVarietyId { get; set; }
    public int GenerationId { get; set; }
    public int Cycle { get; set; }
    /// <summary>
    /// Nothing here checks Cycle against MaxCycle, InventoryDays against MaxInventoryDays, or
    /// DateFrom against DateTo, so any ordering between them rests on the code that sets them.
    /// </summary>
    public int MaxCycle { get; set; }
    public int InventoryDays { get; set; }
    public int MaxInventoryDays { get; set; }
    public int BatchLength { get; set; }
    public int DaysBeforeDelivery { get; set; }
    public DateTime DateFrom { get; set; }
    public DateTime DateTo { get; set; }
    public int RootingDays { get; set; }
    public FlowerPropagationSettings() {}
  }
}
