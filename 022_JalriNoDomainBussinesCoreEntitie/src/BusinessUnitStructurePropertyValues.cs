namespace JalriNo.Domain.BussinesCore.Entities
{
    using JalriNo.Domain.Core.Entities;
    /// <summary>
    /// Like BussinesUnitStructure, adds no fields to Entity; the empty constructor performs no
    /// initialisation beyond the base.
    /// </summary>
    public class BusinessUnitStructurePropertyValues:Entity
    {
        public BusinessUnitStructurePropertyValues()
        {

        }
    }
}
