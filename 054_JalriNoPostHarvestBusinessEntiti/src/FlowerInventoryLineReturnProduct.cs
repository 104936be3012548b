/*
 * One product row inside a FlowerInventoryLineReturn, linked by FlowerInventoryLineReturnId,
 * giving the product, its SequenceOrder, bunch and stem counts, a part product reference, a
 * component id and a Flower object.
 */
using System.Data.Sql;
using System.Data.SqlClient;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.PostHarvest.BusinessEntities
{
    public class FlowerInventoryLineReturnProduct : BusinessEntity
    {
        
        public int FlowerInventoryLineReturnId { get; set; }
        public int ProductId { get; set; }
        public int SequenceOrder { get; set; }
        public int Bunches { get; set; }
        public string Name { get; set; }
        public string Code { get; set; }
        public int PartProductType { get; set; }
        public int PartProductId { get; set; }
        public int Stems { get; set; }
        public JalriNo.Flowers.BusinessEntities.Flower Flower { get; set; }
        public int ProductComponentId { get; set; }
    }
}
