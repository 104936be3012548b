namespace JalriNo.Domain.BussinesCore.Entities
{
    using JalriNo.Domain.Core.Entities;

    /// <summary>
    /// Node of the business-unit tree; ObjectState is the repository's ObjectState as an int.
    /// </summary>
    public class BussinesUnitStructure:Entity
    {
        public BussinesUnitStructure()
        {

        }

        public string Code { get; set; }
        public string Name { get; set; }
        public int? ParentId { get; set; }
        public int Children { get; set; }
        public int Level { get; set; }
        public bool IsBuiltIn { get; set; }
        public bool AllowEditChildren { get; set; }
        public int ObjectState { get; set; }
    }
}
