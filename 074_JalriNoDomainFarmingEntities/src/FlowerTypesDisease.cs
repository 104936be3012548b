/*
 * Pairs a flower type with a disease by integer ids and adds audit fields. GlobalId and
 * GlobalModificationUtcDate are nullable here, while Disease uses a non-nullable GlobalId.
 */
using System;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class FlowerTypesDisease : Entity
    {
        public int FlowerTypeId { get; set; }
        public int DiseaseId { get; set; }

        public DateTime CreationUtcDate { get; set; }
        public string CreationUser { get; set; }
        public DateTime? ModificationUtcDate { get; set; }
        public string ModificationUser { get; set; }
        public DateTime? Deleted { get; set; }
        public DateTime? DeletionUtcDate { get; set; }
        /// <summary>
        /// System.Nullable&lt;System.Guid&gt; is the same type as Guid?.
        /// </summary>
        public System.Nullable<System.Guid> GlobalId { get; set; }
        public System.Nullable<System.DateTime> GlobalModificationUtcDate { get; set; }
    }
}
