/*
 * Holds the data for one order-line status request. It derives from Entity and has no behaviour of
 * its own, so every rule about these values belongs to the code that fills or reads them.
 */
using System;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Shipping.Entities
{
    public class OrderLineStatuses : Entity
    {
        /// <summary>
        /// Both ids are nullable, so null is a legal value and readers must check HasValue before
        /// using them.
        /// </summary>
        public Nullable<Guid> OrderLineStatusId { get; set; }
        public Nullable<int> OrderLineId { get; set; }
        public DateTime RequestedDate { get; set; }
        /// <summary>
        /// ManagedDate is nullable but RequestedDate is not, so an unset RequestedDate holds
        /// DateTime.MinValue rather than null.
        /// </summary>
        public Nullable<DateTime> ManagedDate { get; set; }
        public int Boxes { get; set; }
        public string OrderType { get; set; }
        public string OrderNumber { get; set; }
        public int Item { get; set; }
        public string ManagedOrigin { get; set; }
        public string Responsible { get; set; }
        public string Origin { get; set; }
        public string UC { get; set; }
        public string UP { get; set; }
        public Nullable<DateTime> DueDate { get; set; }
        public Nullable<DateTime> DueDateUP { get; set; }
        public int RequestCategoryId { get; set; }
        public int RequestStatus { get; set; }
        public string Comments { get; set; }
        public Nullable<Guid> GlobalId { get; set; }
        public string CreationUser { get; set; }
        public string ManagedUser { get; set; }
        /// <summary>
        /// The customer and the final customer are each stored as an int id plus a separate name
        /// string, and nothing here keeps each pair in step.
        /// </summary>
        public int CustomerId { get; set; }
        public string Customer { get; set; }
        public int FinalCustomerId { get; set; }
        public string FinalCustomer { get; set; }
        public string NameCategory { get; set; }
        public string NameSubCategory { get; set; }
        /// <summary>
        /// Causes is one string here, while ShipmentProposal holds a list.
        /// </summary>
        public string Causes { get; set; }
        public string email { get; set; }
    }
}
