/*
 * Declares a contract with no behaviour of its own: operations that take shipment proposals,
 * shipment changes or string keys, and return order-line statuses, strings or user email records.
 */
namespace JalriNo.Application.Shipping
{
    using System.Collections.Generic;
    using BusinessEntities = JalriNo.BusinessEntities;
    using Entities = JalriNo.Domain.Shipping.Entities;
    using JalriNo.Application.Core;

    /// <summary>
    /// Extends IService, so any implementation must also provide that interface's members.
    /// </summary>
    public interface IShippingService : IService
    {
        void SaveOrdersRequest(List<Entities.ShipmentProposal> ordersRequest);
        void SaveReceivedOrderLinesShipmentLE(BusinessEntities.ShipmentChange shipmentChange);
        void SaveReceivedOrderLinesShipmentCentral(Entities.ShipmentProposal shipmentProposal);
        List<Entities.OrderLineStatuses> getOrderLinesShipmentCentralPending();
        List<string> GetRequestCauses(Entities.ShipmentProposal DataMessage);
        string GetServicePath(string db, string CompanyCode);
        List<string> GetUsersEmail(string Type, string Order);
        List<Entities.UsersEmail> UsersWorkOrders(string WorkOrder);
    }

}
