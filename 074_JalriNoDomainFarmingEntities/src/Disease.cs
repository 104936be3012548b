/*
 * Holds a disease as plain settable properties: code, name, description and color text, audit
 * fields for creation, modification and deletion, an integer ObjectState and a Guid GlobalId.
 */
using System;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class Disease : Entity
    {
        public string Code { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string Color { get; set; }

        public DateTime CreationUtcDate { get; set; }
        public string CreationUser { get; set; }
        public DateTime? ModificationUtcDate { get; set; }
        public string ModificationUser { get; set; }
        /// <summary>
        /// Deleted and DeletionUtcDate are separate nullable values, and nothing in this class
        /// keeps them in step.
        /// </summary>
        public DateTime? Deleted { get; set; }
        public DateTime? DeletionUtcDate { get; set; }


        public int ObjectState { get; set; }

        public System.Guid GlobalId { get; set; }
    }
}
