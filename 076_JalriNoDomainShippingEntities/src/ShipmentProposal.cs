/*
 * Holds the data for a shipment proposal that derives from Entity, with no behaviour. Some values
 * are kept in two forms: Item as a nullable int and as ItemString, and causes as strings and as
 * RequestAuthorizationCauses objects.
 */
using System;
using System.Collections.Generic;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Shipping.Entities
{
    public class ShipmentProposal : Entity
    {
        public Nullable<Guid> OrderLineStatusId { get; set; }
        public string OrderLineId { get; set; }
        public int ShipmentStatus { get; set; }
        public DateTime RequestedDate { get; set; }
        public Nullable<DateTime> ManagedDate { get; set; }
        public int Boxes { get; set; }
        public string OrderType { get; set; }
        public string OrderNumber { get; set; }
        public string SendTo { get; set; }
        public Nullable<int> Item { get; set; }
        public string Origin { get; set; }
        public string ManagedOrigin { get; set; }
        public string Responsible { get; set; }
        public string Comments { get; set; }
        public string CreationUser { get; set; }
        public string ManagedUser { get; set; }
        public Nullable<int> RequestCategoryId { get; set; }
        public Nullable<int> RequestStatus { get; set; }
        public string UP { get; set; }
        public string UC { get; set; }
        /// <summary>
        /// DueDate is a string, so any date parsing or formatting is left to the code that sets it.
        /// </summary>
        public string DueDate { get; set; }
        public Nullable<Guid> GlobalId { get; set; }
        public string Email { get; set; }
        public string Customer { get; set; }
        /// <summary>
        /// Both string lists start empty rather than null, so callers can call Add at once; Causes
        /// has no initializer and stays null until it is assigned.
        /// </summary>
        public List<string> CausesString { get; set; } = new List<string>();
        public List<string> EmailsString { get; set; }= new List<string>();
        public string ItemString { get; set; }
        /// <summary>
        /// DateUP is not nullable, so it defaults to DateTime.MinValue when unset.
        /// </summary>
        public DateTime DateUP { get; set; }
        public List<RequestAuthorizationCauses> Causes { get; set; }
    }
}
