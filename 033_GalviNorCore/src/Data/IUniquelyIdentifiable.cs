namespace GalviNor.Core.Data
{
    /// <summary>
    /// An object with its own identifier, such as a service client's Guid.
    /// </summary>
    public interface IUniquelyIdentifiable
    {
        object Id { get; set; }
    }
}
