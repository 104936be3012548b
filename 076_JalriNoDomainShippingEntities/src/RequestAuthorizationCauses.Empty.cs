/*
 * Declares a Shipping entity type that adds no members beyond those inherited from Entity.
 */
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Shipping.Entities
{
    public class RequestAuthorizationCauses : Entity
    {
    }
}
