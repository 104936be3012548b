/*
 * Groups a route's segments with its name, origin city and estimated charge, and carries no table
 * or data-contract mapping.
 */
namespace JalriNo.SupplyChain.BusinessEntities
{
    using System.Collections.Generic;
    using System;
	using JalriNo.Common.BusinessEntities;

    [Serializable()]
    public class SupplyChainRoute : BusinessEntity
    {
        #region Properties
		public List<SupplyChainSegment> SupplyChainSegments;

        public string Name { get; set; }
        public int? OriginCityId { get; set; }
        public decimal? EstimatedFullBoxCharge { get; set; }
        #endregion Properties
    
        #region Constructor
        public SupplyChainRoute ()
        {
			// Starts as an empty list so segments can be added without a null check, though the
			// public field can still be reassigned.
			SupplyChainSegments = new List<SupplyChainSegment>();
        }
        #endregion Constructor
    }
}
