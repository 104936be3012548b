using System.Configuration;

namespace GalviNor.Core.Configuration
{
    /// <summary>
    /// One "provider" element: its name and the classes it gives.
    /// </summary>
    public class ClassProviderConfiguration : ConfigurationElement
    {
        [ConfigurationProperty("name", IsRequired = false, IsKey = true)]
        public string Name
        {
            get { return this["name"] as string; }
        }

        [ConfigurationProperty("classes", IsRequired = true)]
        public ClassesCollectionConfiguration Classes
        {
            get { return this["classes"] as ClassesCollectionConfiguration; }
        }
    }
}
