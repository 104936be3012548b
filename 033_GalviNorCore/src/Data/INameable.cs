namespace GalviNor.Core.Data
{
    /// <summary>
    /// An object known by its name, as ObjectContainer finds it.
    /// </summary>
    public interface INameable
    {
        string Name { get; }
    }
}
