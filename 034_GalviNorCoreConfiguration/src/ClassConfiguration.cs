/*
 * Reads one configured class element and presents it as an IClass. Name and type come straight
 * from its attributes. The parameter elements in its parameters child are exposed three ways: as a
 * new list, as the name-to-value map from ToNamedParameters, and as that map's values in an array.
 */
using System.Collections.Generic;
using System.Configuration;
using GalviNor.Core.Runtime;

namespace GalviNor.Core.Configuration
{
    /// <summary>
    /// One "class" element: name, type name ("Type, Assembly") and the constructor parameters in
    /// its "parameters" child.
    /// </summary>
    public class ClassConfiguration : ConfigurationElement, IClass
    {
        [ConfigurationProperty("name", IsRequired = true, IsKey = true)]
        public string Name
        {
            get { return this["name"] as string; }
        }

        [ConfigurationProperty("type", IsRequired = true)]
        public string Type
        {
            get { return this["type"] as string; }
        }

        [ConfigurationProperty("parameters", IsRequired = false)]
        public ParameterCollectionConfiguration ParametersConfiguration
        {
            get { return this["parameters"] as ParameterCollectionConfiguration; }
        }

        public List<IParameter> Parameters
        {
            get
            {
                // Built anew on every read, so changes to the returned list do not reach the
                // configuration.
                List<IParameter> parameters = new List<IParameter>();
                foreach (ParameterConfiguration pc in ParametersConfiguration)
                    parameters.Add(pc);
                return parameters;
            }
        }

        public Dictionary<string, object> NamedParameters
        {
            get { return ParametersConfiguration.ToNamedParameters(); }
        }

        public object[] Arguments
        {
            // Positional order is whatever order the NamedParameters dictionary enumerates.
            get { return new List<object>(NamedParameters.Values).ToArray(); }
        }
    }
}
