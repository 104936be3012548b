/*
 * Extends the thin tracking record with two child collections, one of flower lines and one of
 * hardgood lines, so that a full tracking unit carries its components alongside the fields it
 * inherits.
 */
using System;
using System.Collections.Generic;
using JalriNo.Common.BusinessEntities;
using GalviNor.Core.Data;
using JalriNo.General.BusinessEntities;
using JalriNo.Hardgoods.BusinessEntities;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.BusinessEntities;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [ScriptService()]
    public class ProductionUnitTracking : ThinProductionUnitTracking
    {
        public List<ProductionUnitTrackingFlower> ProductionUnitsTrackingFlowers;
        public List<ProductionUnitTrackingHardgood> ProductionUnitsTrackingHardgoods;

        /// <summary>
        /// Starts both lists empty rather than null, so callers can add lines straight away.
        /// </summary>
        public ProductionUnitTracking()
        {
            this.ProductionUnitsTrackingFlowers = new List<ProductionUnitTrackingFlower>();
            this.ProductionUnitsTrackingHardgoods = new List<ProductionUnitTrackingHardgood>();
        }
    }
}
