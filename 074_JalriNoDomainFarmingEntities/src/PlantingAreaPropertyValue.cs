/*
 * Mirrors the land area entity for planting area properties, holding Value and LinkedValue strings
 * per PlantingAreaPropertyId and Sequence.
 */
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class PlantingAreaPropertyValue : Entity
    {
        public string PlantingAreaPropertyId { get; set; }

        public int Sequence { get; set; }

        public string Value { get; set; }

        public string LinkedValue { get; set; }
    }
}
