/*
 * Holds settable string and integer properties with no logic; unlike BoxCreated, Id here is a
 * string rather than a Guid.
 */
namespace JalriNo.Inventory.BusinessEntities
{
    public class UsdaCreated
    {
        public string BoxId { get; set; }
        public string Id { get; set; }
        public string Type { get; set; }
        public string OrderReference { get; set; }
        public int Pack { get; set; }
        public string MasterGuide { get; set; }
        public string ChildGuide { get; set; }
        public string Grower { get; set; }
        public string AWBId { get; set; }
        public string Importer { get; set; }
    }
}
