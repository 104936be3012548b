/*
 * Declares a Shipping entity type whose whole state and behavior come from the Entity base.
 */
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Shipping.Entities
{
    public class ShipmentProposal : Entity
    {
    }
}
