/*
 * Carries only a code for a farm harvest block, with no table or column attributes.
 */
using System;

using JalriNo.Common.BusinessEntities;
using GalviNor.Core.Data;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    public class ThinFarmHarvestBlocks : BusinessEntity
    {
        public string Code { get; set; }
    }
}
