namespace JalriNo.Domain.BussinesCore.Entities
{
    using JalriNo.Domain.Core.Entities;
    /// <summary>
    /// Value of one custom property (SysPropertyId) of a business unit, as text or as an option.
    /// </summary>
    public class BusinessUnitStructurePropertyValues:Entity
    {
        public BusinessUnitStructurePropertyValues()
        {

        }

        public int BusinessUnitStructureId { get; set; }
        public int SysPropertyId { get; set; }
        public string Value { get; set; }
        public string OptionId { get; set; }
    }
}
