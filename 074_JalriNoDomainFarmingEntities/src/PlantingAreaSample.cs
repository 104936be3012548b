/*
 * A sample taken from a planting area, identified by Code and Sequence and tied to a color and a
 * block, with a required StartDate, an optional EndDate and a nullable Deleted date. Its
 * populations are listed in PlantingAreaSamplePopulations, which is null until assigned.
 */
using System;
using System.Collections.Generic;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;
namespace JalriNo.Domain.Farming.Entities
{
    public class PlantingAreaSample : Entity
    {
        public string PlantingAreaId { get; set; }
        public string ColorId { get; set; }
        public int Sequence { get; set; }
        public string Code { get; set; }
        public string CreationUser { get; set; }
        public DateTime CreationUtcDateTime { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime? EndDate { get; set; }
        public DateTime? Deleted { get; set; }
        public List<PlantingAreaSamplePopulation> PlantingAreaSamplePopulations { get; set; }
        public string BlockId { get; set; }
    }    
}
