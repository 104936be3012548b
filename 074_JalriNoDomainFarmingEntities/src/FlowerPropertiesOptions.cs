/*
 * One option of a flower property: its string OptionId, an integer State and an integer
 * LinkedProperty.
 */
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class FlowerPropertiesOptions : Entity
    {

        public string OptionId { get; set; }
        public int State { get; set; }
        public int LinkedProperty { get; set; }
    }
}
