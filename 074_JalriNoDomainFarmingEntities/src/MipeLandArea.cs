/*
 * Extends LandArea with a MipePlantingArea and a nested list of MipeLandArea children, kept beside
 * the inherited PlantingArea and LandAreas.
 */
using System.Collections.Generic;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class MipeLandArea : LandArea
    {
        public MipePlantingArea MipePlantingArea { get; set; }
        public List<MipeLandArea> MipeLandAreas { get; set; }
    }
}
