/*
 * Converts objects to and from the output of the enterprise library's BinaryFormatter behind the
 * BaseSerializer interface. Serialize first rejects instances for which the inherited
 * ExistsExcludingType check is true. Both Deserialize overloads cast the serialized value to
 * byte[]. Each call builds its own formatter.
 */
using System;
using GalviNor.Core.Runtime;
using GalviNor.EnterpriseLibrary.Core.Serialization;

namespace GalviNor.Core.Serialization
{
    public class BinarySerializer : BaseSerializer
    {
        public override object Serialize(object objectInstance)
        {
            // A matching instance stops here with a plain Exception naming its full type, before
            // any formatter is created.
            if (ExistsExcludingType(objectInstance))
                throw new Exception("Serializer does not work for type '" + objectInstance.GetType().FullName + "'");

            GalviNor.EnterpriseLibrary.Core.Serialization.BinaryFormatter binaryFormatter = new GalviNor.EnterpriseLibrary.Core.Serialization.BinaryFormatter();
            return binaryFormatter.Serialize(objectInstance);
        }
        public override ObjectType Deserialize<ObjectType>(object objectSerialized)
        {
            GalviNor.EnterpriseLibrary.Core.Serialization.BinaryFormatter binaryFormatter = new GalviNor.EnterpriseLibrary.Core.Serialization.BinaryFormatter();
            // An input that is not a byte[] fails with InvalidCastException, as does a result that
            // is not an ObjectType.
            return (ObjectType)binaryFormatter.Deserialize((byte[])objectSerialized);
        }
        public override object Deserialize(object objectSerialized, Type objectType)
        {
            GalviNor.EnterpriseLibrary.Core.Serialization.BinaryFormatter binaryFormatter = new GalviNor.EnterpriseLibrary.Core.Serialization.BinaryFormatter();
            // objectType is not used here, and the result is returned as object without
            // conversion.
            return binaryFormatter.Deserialize((byte[])objectSerialized);
        }
    }
}
