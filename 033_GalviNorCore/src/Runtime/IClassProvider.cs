namespace GalviNor.Core.Runtime
{
    /// <summary>
    /// Gives the classes (type name and constructor parameters) grouped by provider name.
    /// </summary>
    public interface IClassProvider
    {
        IObjectContainer<IClass> GetObjectContainer();
    }
}
