/*
 * Holds only the Name of a removing cause, on top of what Entity provides.
 */
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class RemovingCause : Entity
    {
        public string Name { get; set; }
    }
}
