/*
 * Links a property to a flower type and a planting type, with all ids held as strings, an integer
 * State and the list of option values that property offers.
 */
using System;
using System.Collections.Generic;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class FlowerProperties : Entity
    {
        public string PlantingFlowerTypePropertyId { get; set; }
        public string CreationUser { get; set; }
        public DateTime CreationUtcDate { get; set; }
        public string FlowerTypeId { get; set; }
        public int PlantingType { get; set; }
        public string PropertyId { get; set; }
        public int State { get; set; }

        public List<FlowerPropertiesOptions> ValueOptions { get; set; }                 
    }
}
