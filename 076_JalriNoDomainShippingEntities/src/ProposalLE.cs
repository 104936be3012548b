/*
 * Holds the data for one proposal row. Unlike most of the shipping classes, it does not derive
 * from Entity.
 */
using System;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Shipping.Entities
{
    public class ProposalLE
    {
        public Nullable<Guid> Id { get; set; }
        public string IdPedido { get; set; }
        public string UC { get; set; }
        public string PONumber { get; set; }
        /// <summary>
        /// Item is a string here.
        /// </summary>
        public string Item { get; set; }
        public int Boxes { get; set; }
        public string UP { get; set; }
        public Nullable<DateTime> FlightDate { get; set; }
    }
}
