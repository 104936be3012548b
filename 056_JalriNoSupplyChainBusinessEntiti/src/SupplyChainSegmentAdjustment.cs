/*
 * Records an adjustment tied to a segment id, with an adjustment type and application and
 * responsibility levels.
 */
namespace JalriNo.SupplyChain.BusinessEntities
{
    using System;
	using JalriNo.Common.BusinessEntities;
	using JalriNo.General.BusinessEntities;

    [Serializable()]
    public class SupplyChainSegmentAdjustment : BusinessEntity
    {
        public int SupplyChainSegmentId { get; set; }
        public AdjustmentType AdjustmentType { get; set; }
        public int ApplicationLevel { get; set; }
        public int ResponsabilityLevel { get; set; }
        public SupplyChainSegmentAdjustment()
        {
			// Created in the constructor so AdjustmentType is not null on a new instance.
			AdjustmentType = new AdjustmentType();
        }
    }
}
