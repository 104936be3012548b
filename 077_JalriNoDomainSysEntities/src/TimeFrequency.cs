/*
 * Defines a named time frequency entity with an optional unit and numeric amount, plus creation,
 * modification and deletion audit fields.
 */
using System;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Sys.Entities
{
    public class TimeFrequency : Entity
    {        
        public string Code { get; set; }
		public string Name { get; set; }
		public int? TimeUnit { get; set; }
		public decimal? Frecuency { get; set; }
        public DateTime? ModificationUtcDate { get; set; }
        public string ModificationUser { get; set; }
        /// <summary>
        /// Deleted is a nullable timestamp rather than a boolean flag, and it sits beside a
        /// separate DeletionUtcDate.
        /// </summary>
        public DateTime? Deleted { get; set; }
        public DateTime CreationUtcDate { get; set; }
        public DateTime? DeletionUtcDate { get; set; }

        public int ObjectState { get; set; }
        public Guid GlobalId { get; set; }

    }
}
