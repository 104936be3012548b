/*
 * Reads parameter elements keyed by Name. ToNamedParameters turns them into a name-to-value
 * dictionary whose values carry the type each element declares.
 */
using System;
using System.Collections.Generic;
using System.Configuration;

namespace GalviNor.Core.Configuration
{
    [ConfigurationCollection(typeof(ParameterConfiguration), AddItemName = "parameter")]
    public class ParameterCollectionConfiguration : ConfigurationElementCollection
    {
        public ParameterConfiguration this[int index]
        {
            get { return BaseGet(index) as ParameterConfiguration; }
            set
            {
                if (BaseGet(index) != null)
                {
                    BaseRemoveAt(index);
                }
                BaseAdd(index, value);
            }
        }

        protected override ConfigurationElement CreateNewElement()
        {
            return new ParameterConfiguration();
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            ParameterConfiguration ce = (ParameterConfiguration)element;

            return ce.Name;
        }

        public Dictionary<string, object> ToNamedParameters()
        {
            Dictionary<string, object> np = new Dictionary<string, object>();

            foreach (ParameterConfiguration pc in this)
            {
                // Type.GetType resolves core types such as System.Int32 by their bare name, but
                // other types need an assembly-qualified name. An unresolved name yields null, and
                // ChangeType then throws.
                Type t = Type.GetType(pc.Type);
                // For Name timeout, Type System.Int32 and Value 30, the dictionary gets the int
                // 30. Add throws if two entries share a name.
                np.Add(pc.Name, System.Convert.ChangeType(pc.Value, t));
            }
            return np;
        }
    }
}
