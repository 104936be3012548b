/*
 * Describes a list of provider elements in configuration. The runtime builds a
 * ClassProviderConfiguration for each entry and files it under its Name, and code can read or
 * replace entries by position.
 */
using System.Configuration;

namespace GalviNor.Core.Configuration
{
    [ConfigurationCollection(typeof(ClassProviderConfiguration), AddItemName = "provider")]
    public class ClassProviderCollectionConfiguration : ConfigurationElementCollection
    {
        public ClassProviderConfiguration this[int index]
        {
            get { return base.BaseGet(index) as ClassProviderConfiguration; }
            // The setter replaces rather than inserts: any element already at the index is removed
            // first, so value takes its place.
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
            return new ClassProviderConfiguration();
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            ClassProviderConfiguration ce = (ClassProviderConfiguration)element;

            return ce.Name;
        }
    }
}
