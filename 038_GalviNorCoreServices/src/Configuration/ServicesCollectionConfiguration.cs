/*
 * Defines the collection behind the "service" elements. Each element is keyed by its Name, and the
 * indexer lets a position be read or replaced.
 */
using System.Configuration;

namespace GalviNor.Core.Services.Configuration
{
    [ConfigurationCollection(typeof(ServiceConfiguration), AddItemName = "service")]
    public class ServicesCollectionConfiguration : ConfigurationElementCollection
    {
        public ServiceConfiguration this[int index]
        {
            get { return BaseGet(index) as ServiceConfiguration; }
            // Replacing an element removes whatever is at the index first and then inserts the new
            // one at that same position, so the other elements keep their order.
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
            return new ServiceConfiguration();
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            var serviceConfiguration = (ServiceConfiguration)element;
            return serviceConfiguration.Name;
        }
    }
}
