/*
 * A planting batch, given as an integer Sequence and its PlantingDate.
 */
using System;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class PlantingBatch : Entity
    {
        public int Sequence { get; set; }
        public DateTime PlantingDate { get; set; }
    }
}
