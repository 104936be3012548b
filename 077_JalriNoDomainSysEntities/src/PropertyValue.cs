/*
 * Stores one property value as text for a business unit structure, with both referenced only by
 * integer id.
 */
using System;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Sys.Entities
{
    public class PropertyValue : Entity
    {
        public int BusinessUnitStructureId { get; set; }
        public int sysPropertyId { get; set; }
        public string Value { get; set; }
        public int ObjectState { get; set; }
        public Guid GlobalId { get; set; }
        public string OptionId { get; set; }
    }
}
