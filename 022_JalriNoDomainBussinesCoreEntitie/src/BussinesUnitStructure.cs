namespace JalriNo.Domain.BussinesCore.Entities
{
    using JalriNo.Domain.Core.Entities;

    /// <summary>
    /// Inherits everything from Entity; declares no members of its own, so it has only the base
    /// type's state.
    /// </summary>
    public class BussinesUnitStructure:Entity
    {
        public BussinesUnitStructure()
        {

        }


    }
}
