/*
 * Describes one receiving record: a header with company, order, PO and user fields plus a list of
 * per-line quantities.
 */
using System.Collections.Generic;

namespace JalriNo.Inventory.BusinessEntities
{
    public class ReceivingEvent
    {
        public string CompanyCode { get; set; }
        public int OrderId { get; set; }
        public int POId { get; set; }
        /// <summary>
        /// POLines is null until assigned.
        /// </summary>
        public List<LinesReceivingEvent> POLines { get; set; }
        public int UserId { get; set; }
        public string UserFullName { get; set; }
    }

    public class LinesReceivingEvent
    {
        public int POLineId { get; set; }
        public int QuantityReceiving { get; set; }
    }
}
