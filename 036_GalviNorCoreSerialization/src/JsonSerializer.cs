/*
 * Maps objects to and from JSON text with Newtonsoft.Json's JsonConvert, using the same exclusion
 * check on Serialize as the other BaseSerializer subclasses. Serialize returns a string. Both
 * Deserialize overloads parse whatever ToString yields on the input.
 */
using System;
using GalviNor.Core.Runtime;
using Newtonsoft.Json;

namespace GalviNor.Core.Serialization
{
    public class JsonSerializer : BaseSerializer
    {
        public override object Serialize(object objectInstance)
        {
            if (ExistsExcludingType(objectInstance))
                throw new Exception("Serializer does not work for type '" + objectInstance.GetType().FullName + "'");
            
            return JsonConvert.SerializeObject(objectInstance);
        }

        public override ObjectType Deserialize<ObjectType>(object objectSerialized)
        {
            // Null input returns default (null, or 0 for int) without parsing.
            if (objectSerialized == null)
                return default(ObjectType);

            return JsonConvert.DeserializeObject<ObjectType>(objectSerialized.ToString());
        }

        public override object Deserialize(object objectSerialized, Type objectType)
        {
            if (objectSerialized == null)
                return null;
            
            // objectType tells JsonConvert which type to build from the text.
            return JsonConvert.DeserializeObject(objectSerialized.ToString(), objectType);
        }
    }
}
