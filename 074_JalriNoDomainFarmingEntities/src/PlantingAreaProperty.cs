/*
 * Records the properties set on a planting area. Each PlantingAreaProperty names a property by
 * propertyId, keeps a Sequence and a Deleted flag, and lists the chosen options in selectedValues,
 * whose entries point back through PlantingAreaPropertyId. It has the same shape as the
 * LandAreaProperty pair.
 */
using System.Collections.Generic;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class selectedValues : Entity
    {
        public string PlantingAreaPropertyId { get; set; }
        public int Sequence { get; set; }
        public string OptionId { get; set; }
        public string OptionValue { get; set; }
        public string linkedTo { get; set; }
    }


    public class PlantingAreaProperty : Entity
    {        
        public string PlantingAreaId { get; set; }
        public string propertyId { get; set; }
        public int Sequence { get; set; }
        public bool Deleted { get; set; }
        public string linkedTo { get; set; }
        public List<selectedValues> selectedValues { get; set; }
    }
}
