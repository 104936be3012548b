/*
 * Holds one harvest reception as plain properties with no mapping attributes. It records ids for
 * the reception, variety, zone, block and employees, the reception and creation dates, box and
 * stem counts, a barcode, and optional gram weights.
 */
using System;
using JalriNo.Common.BusinessEntities;
using GalviNor.Core.Data;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    public class ThinHarvestReceptions : BusinessEntity
    {
        public int FarmHarvestReceptionId { get; set; }
        public int FlowerVarietyId { get; set; }
        public int FarmHarvestZoneId { get; set; }
        public int EmployeeRoleId { get; set; }
        public DateTime ReceptionDate { get; set; }
        public DateTime DateCreated { get; set; }
        /// <summary>
        /// Nullable, unlike BunchesPerBox and StemsPerBox, so a reception may lack a
        /// stems-per-bunch value.
        /// </summary>
        public int? StemsPerBunch { get; set; }
        public int BunchesPerBox { get; set; }
        public int StemsPerBox { get; set; }
        public int Boxes { get; set; }
        public string BoxSizeCode { get; set; }
        public int TotalStems { get; set; }
        public int UserId { get; set; }
        public string Barcode { get; set; }
        public int FarmHarvestBlockId { get; set; }
        /// <summary>
        /// Both gram weights are nullable decimals and may be absent.
        /// </summary>
        public decimal? GramsPerBox { get; set; }
        public decimal? GramsPerBuch { get; set; }
        public string ReceptionBy { get; set; }
        public int FarmHarvestZoneEmployeeId { get; set; }
    }
    
}
