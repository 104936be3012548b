/*
 * Describes a configurable property definition as a plain data entity, with optional category,
 * data type and linked property references held as nullable integer ids.
 */
using System;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Sys.Entities
{
    public class Property : Entity
    {
        public string Code { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public int Sequence { get; set; }
        public int? SysPropertyCategoryId { get; set; }
        public int PropertyType { get; set; }
        public int? PropertyDataTypeId { get; set; }
        /// <summary>
        /// Null means no linked property, and the link is kept only as an id rather than as a
        /// navigation object.
        /// </summary>
        public int? LinkedSysPropertyId { get; set; } 
        public bool MultiValue { get; set; }
        public bool AllowNullValue { get; set; }
        public bool OptionValue { get; set; }
        public int ObjectState { get; set; }
        public Guid GlobalId { get; set; }

    }
}
