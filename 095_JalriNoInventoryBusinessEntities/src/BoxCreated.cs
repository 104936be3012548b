/*
 * Carries one box's data as public settable properties with no behavior, validation or defaults
 * beyond the language's own.
 */
using System;

namespace JalriNo.Inventory.BusinessEntities
{
    public class BoxCreated
    {
        public Guid Id { get; set; }
        public string BoxId { get; set; }
        public string BoxCode { get; set; }
        public int Pack { get; set; }
        public string FlowerOrderId { get; set; }
        public int POLineId { get; set; }
        public int ZoneId { get; set; }
        public string ApprovedBy { get; set; }
        public string POType { get; set; }
        public int ReferenceBoxId { get; set; }
        public string CompanyCode { get; set; }
        /// <summary>
        /// DueDate is a non-nullable DateTime, so an unset value reads as DateTime.MinValue.
        /// </summary>
        public DateTime DueDate { get; set; }
        public string Product { get; set; }
        public int PONumber { get; set; }
    }
}
