/*
 * Describes a planting on a land area. Most references come in pairs of a string id and a text
 * value: type, planting type, land area, variety, season and removing cause. Plantings form a tree
 * through ParentId, Level, Children and the PlantingAreas list, and each one can carry
 * PlantingAreaProperty entries.
 */
using System;
using System.Collections.Generic;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class PlantingArea : Entity
    {
        public string PlantingTypeId { get; set; }
        public string PlantingType { get; set; }
        
        public string LandAreaId { get; set; }
        public string LandArea { get; set; }
        
        public string TypeId { get; set; }
        public string Type { get; set; }
        
        public string FlowerVarietyId { get; set; }
        public string Variety { get; set; }        

        public int? Generation { get; set; }
        public string PlantingBatchId { get; set; }
                
        public decimal QuantityPlanted { get; set; }
        public decimal QuantityRemoved { get; set; }
        /// <summary>
        /// QuantityRemaining is nullable and set on its own. Nothing here works it out from
        /// QuantityPlanted minus QuantityRemoved, so 100 planted and 20 removed does not fill in
        /// 80.
        /// </summary>
        public decimal? QuantityRemaining { get; set; }

        public DateTime? PlantingDate { get; set; }
        public string PlantingCalendarWeekId { get; set; }
        /// <summary>
        /// The planting week is held three ways, as a date, a calendar week id and an optional week
        /// number, and nothing ties them together. The removing fields below follow the same
        /// pattern.
        /// </summary>
        public int? PlantingWeek { get; set; }

        public DateTime? RemovingDate { get; set; }
        public string RemovingCalendarWeekId { get; set; }
        public int? RemovingWeek { get; set; }

        public string SeasonId { get; set; }
        public string Season { get; set; }
        public string SeasonYear { get; set; }
        
        public string RemovingCauseId { get; set; }
        public string RemovingCause { get; set; }

        public string CreationUser { get; set; }
        public DateTime CreationUtcDateTime { get; set; }

        public string OwnerEmployeeId { get; set; }
        public string OriginVendorId { get; set; }

        public string Employee { get; set; }
        public string EmployeeCode { get; set; }
                
        public bool IsPartial { get; set; }
        public string Notes { get; set; }
        
        public string ParentId { get; set; }        
        public int Children { get; set; }
        public int Level { get; set; }
        public DateTime? Deleted { get; set; }


        public Guid? GlobalId { get; set; }
        public DateTime? GlobalModificationUtcDate { get; set; }

        public List<PlantingArea> PlantingAreas { get; set; }
        public List<PlantingAreaProperty> PlantingAreaProperties { get; set; }

        public int? PlantingBachtLocal { get; set; }

        public string PlantingDateView { get; set; }
        public string VarietyView { get; set; }        
        public string TypeView { get; set; }

        public bool SaveServer { get; set; }

        public bool PlantingAreaSample { get; set; }
        public bool PlantingAreasSamplePopulation { get; set; }

        /// <summary>
        /// IsPilotOrHomogeneous is a short rather than a bool, so it can hold more than two values.
        /// </summary>
        public short IsPilotOrHomogeneous { get; set; }

        public string Color { get; set; }

    }
}
