/*
 * Reads an integration section from a .NET configuration file into typed objects. The section
 * holds a required collection of integratorConnection elements, each with an active flag, an
 * interface string and a nested class setting, and the collection keys each entry by that class's
 * name.
 */
using System.Configuration;
using GalviNor.Core.Configuration;

namespace JalriNo.Integration.Configuration
{
    public class IntegratorConnection : ConfigurationElement
    {
        [ConfigurationProperty("isActive", IsRequired = true, DefaultValue = false)]
        public bool IsActive
        {
            get { return (bool)this["isActive"]; }
        }

        [ConfigurationProperty("integrationInterface", IsRequired = true)]
        public string IntegrationInterface
        {
            get { return this["integrationInterface"] as string; }
        }

        [ConfigurationProperty("integratorClass", IsRequired = true)]
        public ClassConfiguration IntegratorClass
        {
            get { return this["integratorClass"] as ClassConfiguration; }
        }
    }

    [ConfigurationCollection(typeof(IntegratorConnection), AddItemName = "integratorConnection")]
    public class IntegratorConnections : ConfigurationElementCollection
    {
        public IntegratorConnection this[int index]
        {
            get
            {
                return base.BaseGet(index) as IntegratorConnection;
            }
            // Replaces rather than inserts: any element already at this index is removed first, so
            // the new one takes its position.
            set
            {
                if (base.BaseGet(index) != null)
                {
                    base.BaseRemoveAt(index);
                }
                this.BaseAdd(index, value);
            }
        }
        protected override ConfigurationElement CreateNewElement()
        {
            return new IntegratorConnection();
        }

        /// <summary>
        /// Reads IntegratorClass.Name to form the key, so entries whose class settings share a Name
        /// share a key.
        /// </summary>
        protected override object GetElementKey(ConfigurationElement element)
        {
            string key = "";
            IntegratorConnection integratorConnection = (IntegratorConnection)element;
            key = integratorConnection.IntegratorClass.Name;
            return key;
        }
    }

    public class IntegrationConfigurationSection : ConfigurationSection
    {
        /// <summary>
        /// Entries appear inside this element as integratorConnection children, the add-item name
        /// set on the collection type.
        /// </summary>
        [ConfigurationProperty("integratorConnections", IsRequired = true)]
        public IntegratorConnections connections
        {
            get { return this["integratorConnections"] as IntegratorConnections; }
        }
    }
}
