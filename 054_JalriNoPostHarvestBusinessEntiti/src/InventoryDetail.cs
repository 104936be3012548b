/*
 * Groups a zone id, flower type, color and variety as text, and units per box.
 */
using System.Data.SqlClient;

namespace JalriNo.PostHarvest.BusinessEntities
{
    public class InventoryDetail
    {
        public int ZoneId { get; set; }
        public string FlowerType { get; set; }
        public string FlowerColor { get; set; }
        public string FlowerVariety { get; set; }
        public int UnitsPerBox { get; set; }
    }
}
