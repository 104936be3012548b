/*
 * Carries one flower transaction's identifiers, quantity and timing, and can clone itself so that
 * a changed record can start from an existing one.
 */
using System;
 
namespace JalriNo.Farming.OptimizationModel {
  public class FlowerItemTransactionExplicit {
    public string Report { get; set; }
    public int FacilityId { get; set; }
    public int FlowerVarietyId { get; set; }
    public int GenerationTypeId { get; set; }
    public int GenerationId { get; set; }
    public double Quantity { get; set; }
    public int TransactionWeek { get; set; }
    public DateTime TransactionDate { get; set; }
    internal int TransactionDateNumber { get; set; }
    public int Age { get; set; }
    public int CustomerId { get; set; }
    public int Cycle { get; set; }
    public int LandAreaId { get; set; }
    public FlowerItemTransactionExplicit() {}
    /// <summary>
    /// Every property, the internal date number included, is a value type or an immutable string,
    /// so editing the clone never alters the source.
    /// </summary>
    public FlowerItemTransactionExplicit ShallowCopy() {
      return (FlowerItemTransactionExplicit)MemberwiseClone();
    }
  }
}
