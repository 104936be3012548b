/*
 * Pairs an order-line shipment status id with a request cause id, both stored as strings.
 */
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Shipping.Entities
{
    public class RequestAuthorizationCauses : Entity
    {
        public string OrderLineShipmentStatusId { get; set; }
        public string RequestCauseId { get; set; }
    }
}
