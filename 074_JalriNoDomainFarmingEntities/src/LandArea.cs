/*
 * Models land areas as a tree: each LandArea points up through a string ParentId, records its
 * Level and a Children count, and can hold its child areas in LandAreas. An area may carry one
 * PlantingArea and a list of LandAreaProperty entries, and each entry lists the option values
 * chosen for it in LandAreaselectedValues. All of the child collections are left null until a
 * caller sets them.
 */
using System;
using System.Collections.Generic;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class LandArea :  Entity
    {
        public string LandId { get; set; }        
        public string Code { get; set; }
        public string FullCode { get; set; }
        public string Name { get; set; }
        public string FullName { get; set; }        
        public decimal Area { get; set; }
        public DateTime? BuildingDate { get; set; }
        public string CreationUser { get; set; }
        public DateTime CreationUtcDateTime { get; set; }
        public string ModificationUser { get; set; }
        public DateTime? ModificationUtcDateTime { get; set; }
        public int Status { get; set; }
        public string ParentId { get; set; }
        /// <summary>
        /// Children is a count kept beside the LandAreas list, and nothing here keeps the two
        /// equal.
        /// </summary>
        public int Children { get; set; }
        public int Level { get; set; }
        public bool BuiltIn { get; set; }
        public DateTime? Deleted { get; set; }
        public Guid? GlobalId { get; set; }
        public DateTime? GlobalModificationUtcDate { get; set; }
                
        public List<LandArea> LandAreas { get; set; }
        
        public PlantingArea PlantingArea { get; set; }

        public List<LandAreaProperty> LandAreasProperties { get; set; }

        public string Plate { get; set; }
        public string LandAreaIdCopy { get; set; }

        public int HasPlanting { get; set; }
    }


    public class LandAreaProperty : Entity
    {
        public string LandAreaId { get; set; }
        public string propertyId { get; set; }
        public int Sequence { get; set; }
        /// <summary>
        /// Deleted here is a bool flag, while LandArea.Deleted is a nullable date.
        /// </summary>
        public bool Deleted { get; set; }
        public string linkedTo { get; set; }
        public List<LandAreaselectedValues> LandAreaselectedValues { get; set; }
    }

    public class LandAreaselectedValues : Entity
    {
        /// <summary>
        /// Points back to its LandAreaProperty through this string id.
        /// </summary>
        public string LandAreaPropertyId { get; set; }
        public int Sequence { get; set; }
        public string OptionId { get; set; }
        public string OptionValue { get; set; }
        public string LinkedValue { get; set; }
    }
}
