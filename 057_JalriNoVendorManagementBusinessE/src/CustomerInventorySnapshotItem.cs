/*
 * Holds one customer's inventory line as recorded on a snapshot date. It derives from
 * BusinessEntity and exposes plain get/set properties with no checks between them.
 */
using System;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.VendorManagement.BusinessEntities
{
    public class CustomerInventorySnapshotItem : BusinessEntity
    {
        /// <summary>
        /// The customer is referenced by integer id; an unset id reads as zero.
        /// </summary>
        private int _customerId;
        /// <summary>
        /// An unset snapshot date stays at DateTime.MinValue.
        /// </summary>
        private DateTime _snapshotDate;
        private string _code;
        private string _identifier;
        private string _description;
        /// <summary>
        /// Quantity is a non-nullable decimal, so an unset value reads as zero.
        /// </summary>
        private decimal _quantity;
        /// <summary>
        /// The delivery, reported and dumped quantities are nullable, so null can tell an absent
        /// figure apart from a recorded zero. No code here relates them to Quantity.
        /// </summary>
        private decimal? _quantityDelivery;
        private decimal? _quantityReported;
        private decimal? _quantityDumped;

        public int CustomerId
        {
            get { return _customerId; }
            set { _customerId = value; }
        }

        public DateTime SnapshotDate
        {
            get { return _snapshotDate; }
            set { _snapshotDate = value; }
        }

        public string Code
        {
            get { return _code; }
            set { _code = value; }
        }

        public string Identifier
        {
            get { return _identifier; }
            set { _identifier = value; }
        }

        public string Description
        {
            get { return _description; }
            set { _description = value; }
        }

        public decimal Quantity
        {
            get { return _quantity; }
            set { _quantity = value; }
        }

        public decimal? QuantityDelivery
        {
            get { return _quantityDelivery; }
            set { _quantityDelivery = value; }
        }

        public decimal? QuantityReported
        {
            get { return _quantityReported; }
            set { _quantityReported = value; }
        }

        public decimal? QuantityDumped
        {
            get { return _quantityDumped; }
            set { _quantityDumped = value; }
        }
    }
}
