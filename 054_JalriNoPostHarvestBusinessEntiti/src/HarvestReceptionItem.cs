namespace JalriNo.PostHarvest.BusinessEntities
{
    #region Using Declarations

    using System;
    using System.Data.Sql;
    using System.Data.SqlClient;
    
    #endregion
    
    /// <summary>   The <see cref="HarvestReceptionItem" /> class is used to hold the information of an item in a harvest reception.
    /// </summary>
    public class HarvestReceptionItem
    {
        /// <summary>   Default constructor. </summary>
        public HarvestReceptionItem()
        {
            // An Id of -1 marks an item that has not been saved yet.
            Id = -1;
            // DateCreated is set to the local time at construction.
            DateCreated = DateTime.Now;
        }

        /// <summary>   Gets or sets the identifier.    </summary>
        public int Id { get; set; }
        public int FlowerVarietyId { get; set; }
        public int FarmHarvestZoneId { get; set; }
        public int EmployeeRoleId { get; set; }
        public DateTime ReceptionDate { get; set; }
        public DateTime DateCreated { get; set; }
        /// <summary>
        /// StemsPerBunch is nullable and the other counts are not. Nothing here derives StemsPerBox
        /// or TotalStems from the other counts; for example, 10 stems per bunch and 20 bunches per
        /// box would give 200 stems per box.
        /// </summary>
        public int? StemsPerBunch { get; set; }
        public int BunchesPerBox { get; set; }
        public int StemsPerBox { get; set; }
        public int Boxes { get; set; }
        public string BoxSizeCode { get; set; }
        public int TotalStems { get; set; }
        public int UserId { get; set; }
        public string Barcode { get; set; }
        public string BlockCode { get; set; }
        /// <summary>
        /// GramsPerBox is nullable and may be left unset.
        /// </summary>
        public decimal? GramsPerBox { get; set; }
    }
}
