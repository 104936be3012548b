/*
 * Extends PlantingArea with a family id and value and its own list of MipePlantingArea children,
 * kept beside the inherited PlantingAreas list.
 */
using System.Collections.Generic;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class MipePlantingArea : PlantingArea
    {
        public string FamilyId { get; set; }
        public string FamilyValue { get; set; }
        public List<MipePlantingArea> MipePlantingAreas { get; set; }
    }
}
