using System.Configuration;

namespace GalviNor.Core.Services.Configuration
{
    /// <summary>
    /// A "service" element: the service name requests use and the name of its class in "classes".
    /// </summary>
    public class ServiceConfiguration : ConfigurationElement
    {
        [ConfigurationProperty("name", IsRequired = true, IsKey = true)]
        public string Name
        {
            get { return this["name"] as string; }
        }

        [ConfigurationProperty("className", IsRequired = true)]
        public string ClassName
        {
            get { return this["className"] as string; }
        }
    }
}
