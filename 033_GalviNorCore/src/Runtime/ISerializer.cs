using System;

namespace GalviNor.Core.Runtime
{
    /// <summary>
    /// Turns objects into a serialized form (text or bytes) and back; BaseSerializer implements it.
    /// </summary>
    public interface ISerializer
    {
        object Serialize(object objectInstance);

        ObjectType Deserialize<ObjectType>(object objectSerialized);

        object Deserialize(object objectSerialized, Type objectType);
    }
}
