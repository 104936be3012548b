/*
 * Serializes objects to byte arrays with SharpSerializer in binary mode, the true flag given to
 * each new instance, and restores them from such arrays. Serialize applies the inherited exclusion
 * check, writes into a MemoryStream and returns its contents. Both Deserialize overloads require
 * the input's runtime type to be exactly byte[] and read it through a stream over that array.
 */
using System;
using System.IO;
using GalviNor.Core.Runtime;
using Polenter.Serialization;

namespace GalviNor.Core.Serialization
{
    public class PolenterBinSerializer : BaseSerializer
    {
		public override object Serialize(object objectInstance)
        {
            if (ExistsExcludingType(objectInstance))
                throw new Exception("Serializer does not work for type '" + objectInstance.GetType().FullName + "'");

            var serializer = new SharpSerializer(true);

            using (MemoryStream memoryStream = new MemoryStream())
            {
                serializer.Serialize(objectInstance, memoryStream);
                // ToArray copies the written bytes out before the using block disposes the stream.
                return memoryStream.ToArray();
            }
        }

        public override ObjectType Deserialize<ObjectType>(object objectSerialized)
        {
            // A null input throws NullReferenceException from GetType before this check is
            // reached.
            if (!objectSerialized.GetType().Equals(typeof(byte[])))
                throw new Exception("objectSerialized must be a byte[].");

            var serializer = new SharpSerializer(true);
            Stream stream = new MemoryStream((byte[])objectSerialized);
            return (ObjectType)serializer.Deserialize(stream);
        }

        public override object Deserialize(object objectSerialized, Type objectType)
        {
            if (!objectSerialized.GetType().Equals(typeof(byte[])))
                throw new Exception("objectSerialized must be a byte[].");

            var serializer = new SharpSerializer(true);
            Stream stream = new MemoryStream((byte[])objectSerialized);
            // objectType is not used, and the deserialized object is returned as is.
            return serializer.Deserialize(stream);
        }
    }
}
