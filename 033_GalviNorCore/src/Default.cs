/*
 * Holds fixed names used as fallbacks: the container key that ObjectContainer falls back to when
 * no container name is given, and assembly-qualified type names, in the "Type, Assembly" form that
 * Type.GetType accepts, for a JSON serializer, a binary serializer and the text encoder.
 */
namespace GalviNor.Core
{
    public static class Default
    {
        public static string Container
        {
            get
            {
                return "DefaultContainer";
            }
        }

        public static string JsonSerializer
        {
            get
            {
                return "GalviNor.Core.Serialization.JsonSerializer, GalviNor.Core.Serialization";
            }
        }

        public static string BinarySerializer
        {
            get
            {
                return "GalviNor.Core.Serialization.BinarySerializer, GalviNor.Core.Serialization";
            }
        }

        public static string Encoder
        {
            get
            {
                return "GalviNor.Core.Text.Encoding, GalviNor.Core";
            }
        }
    }
}
