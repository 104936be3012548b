/*
 * Holds the class elements of a provider as ClassConfiguration entries keyed by Name, so each
 * entry can be reached either by position or by that name.
 */
using System.Configuration;

namespace GalviNor.Core.Configuration
{
    [ConfigurationCollection(typeof(ClassConfiguration), AddItemName = "class")]
    public class ClassesCollectionConfiguration : ConfigurationElementCollection
    {
        public ClassConfiguration this[int index]
        {
            get { return BaseGet(index) as ClassConfiguration; }
            set
            {
                if (BaseGet(index) != null)
                {
                    BaseRemoveAt(index);
                }
                // Removing the old element first makes the setter a replacement at the same
                // position instead of a shift.
                BaseAdd(index, value);
            }
        }

        /// <summary>
        /// This read-only lookup uses the same Name that GetElementKey returns as the key.
        /// </summary>
        public ClassConfiguration this[string name]
        {
            get { return BaseGet(name) as ClassConfiguration; }
        }

        protected override ConfigurationElement CreateNewElement()
        {
            return new ClassConfiguration();
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            ClassConfiguration ce = (ClassConfiguration)element;

            return ce.Name;
        }
    }
}
