/*
 * Maps one parameter element onto IParameter. Name is the required key, and type falls back to
 * System.String when omitted. The value stays the raw attribute text, which the explicit
 * IParameter.Value returns unchanged. Direction is always Input, since the element has no
 * attribute for it.
 */
using System.Configuration;
using GalviNor.Core.Runtime;

namespace GalviNor.Core.Configuration
{
    /// <summary>
    /// One "parameter" element: name, type name and the value as text.
    /// </summary>
    public class ParameterConfiguration : ConfigurationElement, IParameter
    {
        [ConfigurationProperty("name", IsRequired = true, IsKey = true)]
        public string Name
        {
            get { return this["name"] as string; }
        }

        [ConfigurationProperty("type", IsRequired = false, DefaultValue = "System.String")]
        public string Type
        {
            get { return this["type"] as string; }
        }

        [ConfigurationProperty("value", IsRequired = false)]
        public string Value
        {
            get { return this["value"] as string; }
        }

        object IParameter.Value
        {
            get { return Value; }
        }

        public ParameterDirection Direction
        {
            get { return ParameterDirection.Input; }
        }
    }
}
