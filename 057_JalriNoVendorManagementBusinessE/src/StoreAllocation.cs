/*
 * Records an allocation for one store within a customer group on a given date. It derives from
 * BusinessEntity and has three optional stages, each stored as a nullable timestamp plus a name
 * string.
 */
using System;

namespace JalriNo.VendorManagement.BusinessEntities
{
    public class StoreAllocation : Common.BusinessEntities.BusinessEntity
    {
        private int _customerGroupId;
        private int _storeId;
        /// <summary>
        /// Date is non-nullable and reads as DateTime.MinValue until it is set.
        /// </summary>
        private DateTime _date;
        /// <summary>
        /// Each nullable date pairs with the string field after it. The setters are independent, so
        /// a date can be set without a name or a name without a date. Nothing here keeps an order
        /// among the executed, approved and closed stages.
        /// </summary>
        private DateTime? _dateExecuted;
        private string _executedBy;
        private DateTime? _dateApproved;
        private string _approvedBy;
        private DateTime? _dateClosed;
        private string _closedBy;

        public int CustomerGroupId
        {
            get { return _customerGroupId; }
            set { _customerGroupId = value; }
        }

        public int StoreId
        {
            get { return _storeId; }
            set { _storeId = value; }
        }

        public DateTime Date
        {
            get { return _date; }
            set { _date = value; }
        }

        public DateTime? DateExecuted
        {
            get { return _dateExecuted; }
            set { _dateExecuted = value; }
        }

        public string ExecutedBy
        {
            get { return _executedBy; }
            set { _executedBy = value; }
        }

        public DateTime? DateApproved
        {
            get { return _dateApproved; }
            set { _dateApproved = value; }
        }

        public string ApprovedBy
        {
            get { return _approvedBy; }
            set { _approvedBy = value; }
        }

        public DateTime? DateClosed
        {
            get { return _dateClosed; }
            set { _dateClosed = value; }
        }

        public string ClosedBy
        {
            get { return _closedBy; }
            set { _closedBy = value; }
        }
    }
}
