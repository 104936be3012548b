/*
 * Carries one quality inspection report. It holds inspection counts and flags, order, vendor,
 * customer and product details, and child lists of issues and images. State uses an enum nested in
 * this class to mark the report as added, unchanged, modified or deleted. Issues and images each
 * declare their own separate enums with the same member names.
 */
namespace JalriNo.Domain.Quality.Entities
{
    using System;
    using System.Collections.Generic;
    using JalriNo.Domain.Core.Entities;

    public class Report : Entity
    {
        public int QualityReportId { get; set; }
        public DateTime ReportDate { get; set; }
        public int POLineId { get; set; }
        public int POTypeId { get; set; }
        public string FarmId { get; set; }
        public string AWBMaster { get; set; }
        public string AWBHome { get; set; }
        public DateTime? AWBDate { get; set; }
        /// <summary>
        /// Inspection counts are decimals here, while the order-side Pack, BunchesPerBox and Boxes
        /// below are nullable ints.
        /// </summary>
        public decimal InspectedBoxes { get; set; }
        public decimal InspectedBunchesPerBox { get; set; }
        public string InspectedBy { get; set; }
        public int? InspectedByEmployeeId { get; set; }
        public string InspectedByEmployeeIdentifier { get; set; }
        public decimal? BoxTemperature { get; set; }
        public string Comments { get; set; }
        public DateTime CreationUtcDate { get; set; }
        public string ReportCultureId { get; set; }
        public bool Rate { get; set; }
        public bool ReportPercentages { get; set; }
        public decimal? TotalPercentage { get; set; }
        public DateTime? ImporterDate { get; set; }
        public bool IsQualityReport { get; set; }
        public bool IsCustomerClaim { get; set; }
        public bool IsConformingProduct { get; set; }
        public bool IsHighPriority { get; set; }
        public string Prebook { get; set; }
        public string FlowerColor { get; set; }
        public string Code4COM { get; set; }
        /// <summary>
        /// The class never creates either list, so both are null until assigned, and code reading
        /// them must check for null or set them first.
        /// </summary>
        public List<ReportIssue> ReportIssues { get; set; }
        public List<ReportImage> ReportImages { get; set; }
        /// <summary>
        /// Because Added is the first member of ObjectState, a new Report starts as Added unless
        /// State is set explicitly.
        /// </summary>
        public ObjectState State { get; set; }

        /// <summary>
        /// Every property from here down is a nullable value or a string, so any of them may be
        /// left empty as null.
        /// </summary>
        public int? POId { get; set; }
        public string PORef { get; set; }
        public DateTime? PODueDate { get; set; }
        public DateTime? POVendorDate { get; set; }
        public DateTime? POVendorSourceDate { get; set; }
        public string Vendor { get; set; }
        public int? VendorId { get; set; }
        public string Farm { get; set; }
        public int? FarmOrderId { get; set; }
        public string FarmOrderRef { get; set; }
        public string Customer { get; set; }
        public int? CustomerId { get; set; }
        public string CustomerGroup { get; set; }
        public int? CustomerGroupId { get; set; }
        public int? OrderId { get; set; }
        public string OrderPONo { get; set; }
        public string Product { get; set; }
        public string ProductCode { get; set; }
        public string Recipe { get; set; }
        public int? RecipeId { get; set; }
        public int? ProductTypeId { get; set; }
        public string ProductUPC { get; set; }
        public string ProductUPCName { get; set; }
        public string ProductPulldate { get; set; }
        public string ProductRetailPrice { get; set; }
        public string BoxCode { get; set; }
        public int? Pack { get; set; }
        public int? BunchesPerBox { get; set; }
        public int? Boxes { get; set; }
        public bool? IsPartner { get; set; }


        /// <summary>
        /// This enum is a different type from the ObjectState enums in ReportImage and ReportIssue,
        /// so moving a value between them needs a cast or a mapping by name.
        /// </summary>
        public enum ObjectState
        {
            Added,
            Unchanged,
            Modified,
            Deleted
        }
    }
}
