/*
 * A flat, string-keyed record that ties a variety and planting week to a block, land area,
 * planting area, parent and sample population, with a FullCode and an Active flag. Unlike the
 * other classes here, it does not derive from Entity.
 */
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class HomogeneousBed    
    {
        public string FlowerVarietyId { get; set; }
        public string PlantingCalendarWeekId { get; set; }
        public string BlockId { get; set; }
        public string LandAreaId { get; set; }
        public string PlantingParentId { get; set; }
        public string PlantingAreaId { get; set; }
        public string PlantingAreaSamplePopulationId { get; set; }
        public string FullCode { get; set; }
        public bool Active { get; set; }
    }
}
