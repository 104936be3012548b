/*
 * Describes one leg of a route between two locations, with its transit days, an optional carrier
 * and a list of adjustments. The class is mapped to dbo.tblSupplyChainSegments. Its constructor
 * fills all three reference-typed properties, so a new segment has no null nested objects.
 */
namespace JalriNo.SupplyChain.BusinessEntities
{
    using GalviNor.Core.Data;
    using System.Collections.Generic;
    using System.Runtime.Serialization;
    using System;
	using JalriNo.Common.BusinessEntities;

    [Serializable()]
    [DataContract]
    [DatabaseTable (Schema = "dbo", Name="tblSupplyChainSegments", PrimaryKey = "SupplyChainSegmentId")]
    public class SupplyChainSegment : BusinessEntity
    {
        #region Properties
        public int SupplyChainRouteId { get; set; }
        public int SequenceNumber { get; set; }
        public SupplyChainLocation FromSupplyChainLocation { get; set; }
        public SupplyChainLocation ToSupplyChainLocation { get; set; }
        public List<SupplyChainSegmentAdjustment> SupplyChainSegmentAdjustments { get; set; }
        public int TransitDays { get; set; }
        public int? CarrierId { get; set; }
        #endregion Properties
    
        #region Constructor
        public SupplyChainSegment ()
        {
			// Placeholder locations let callers set fields such as Name directly on a new segment;
			// a real location must be assigned to replace them.
			FromSupplyChainLocation = new SupplyChainLocation();
			ToSupplyChainLocation = new SupplyChainLocation();
			SupplyChainSegmentAdjustments = new List<SupplyChainSegmentAdjustment>();
        }
        #endregion Constructor
    }
}
