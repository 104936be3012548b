using GalviNor.Core.Data;

namespace GalviNor.Core.Runtime
{
    /// <summary>
    /// Gives a container of named objects, such as the classes of a configuration section.
    /// </summary>
    public interface IObjectProvider<ObjectType> where ObjectType : INameable
    {
        IObjectContainer<ObjectType> GetObjectContainer();
    }
}
