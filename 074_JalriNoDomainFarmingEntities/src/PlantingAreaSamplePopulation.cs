/*
 * One population within a PlantingAreaSample, linked by string ids both to the sample and to a
 * planting area, with a date range in which only EndDate is optional, and a FullCode.
 */
using System;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;
namespace JalriNo.Domain.Farming.Entities
{
    public class PlantingAreaSamplePopulation : Entity
    {
        public string PlantingAreaSampleId { get; set; }
        public string PlantingAreaId { get; set; }
        public string CreationUser { get; set; }
        public DateTime CreationUtcDateTime { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime? EndDate { get; set; }
        public DateTime? Deleted { get; set; }
        public string FullCode { get; set; }
    }
}
