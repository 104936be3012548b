// Written for this build: the configuration sections of JalriNo.DataSync.Configuration that 040's
// WinWebServiceIntegrationCommand.DoTransfer reads ("dataSyncConfiguration", "businessUnitDataSyncConfiguration").
// XML:
// <dataSyncConfiguration><dataSyncProcesses>
//   <dataSyncProcess name="EstimatesTransfer01" enabled="true">
//     <dataSource name="" type="Ns.T, Asm" connectionString="" providerName=""><dataSyncParameters><dataSyncParameter name="" value=""/></dataSyncParameters></dataSource>
//     <dataDestination .../> <eventProvider .../>
//   </dataSyncProcess></dataSyncProcesses></dataSyncConfiguration>
// <businessUnitDataSyncConfiguration><businessUnitDataSyncProcesses>
//   <businessUnitDataSyncProcess name="EstimatesTransfer01"><businessUnits><businessUnit code="01"/></businessUnits></businessUnitDataSyncProcess>
// </businessUnitDataSyncProcesses></businessUnitDataSyncConfiguration>
using System.Collections.Generic;
using System.Configuration;

namespace JalriNo.DataSync.Configuration
{
    /// <summary>
    /// A collection of elements of one type, read in the order they stand, keyed by keyName.
    /// </summary>
    public class DataSyncElementCollection<T> : ConfigurationElementCollection, IEnumerable<T> where T : ConfigurationElement, new()
    {
        /// <summary>
        /// Name of the attribute that identifies an element in this collection; GetElementKey reads
        /// it, and the concrete collections pass "name" or "code".
        /// </summary>
        private readonly string keyName;

        /// <summary>
        /// Protected, so only the concrete collections below fix the key. Each of them has the
        /// public parameterless constructor the configuration system needs to create it.
        /// </summary>
        protected DataSyncElementCollection(string keyName)
        {
            this.keyName = keyName;
        }

        /// <summary>
        /// Hides the base's untyped enumerator, so foreach over a collection yields T directly, in
        /// the order the elements stand in the file. This method also serves as the
        /// IEnumerable&lt;T&gt; implementation.
        /// </summary>
        public new IEnumerator<T> GetEnumerator()
        {
            for (int i = 0; i < Count; i++)
                yield return (T)BaseGet(i);
        }

        /// <summary>
        /// Called by the configuration system for each add-item element; the new() constraint lets
        /// it create the element type.
        /// </summary>
        protected override ConfigurationElement CreateNewElement()
        {
            return new T();
        }

        /// <summary>
        /// Returns the value of the key attribute. For BusinessUnits, keyed by "code", the element
        /// &lt;businessUnit code="01"/&gt; gives "01".
        /// </summary>
        protected override object GetElementKey(ConfigurationElement element)
        {
            return element.ElementInformation.Properties[keyName].Value;
        }
    }

    public class DataSyncParameter : ConfigurationElement
    {
        /// <summary>
        /// Name is the parameter's key. Both attributes are required, so a parameter without a
        /// value fails when the section loads.
        /// </summary>
        [ConfigurationProperty("name", IsRequired = true, IsKey = true)]
        public string Name { get { return (string)this["name"]; } }

        [ConfigurationProperty("value", IsRequired = true)]
        public string Value { get { return (string)this["value"]; } }
    }

    /// <summary>
    /// AddItemName makes each child element be written as &lt;dataSyncParameter .../&gt; instead of
    /// the default &lt;add .../&gt;.
    /// </summary>
    [ConfigurationCollection(typeof(DataSyncParameter), AddItemName = "dataSyncParameter")]
    public class DataSyncParameters : DataSyncElementCollection<DataSyncParameter>
    {
        public DataSyncParameters() : base("name") { }
    }

    /// <summary>
    /// A class the process creates by type name with its connection string, and the parameters it is handed.
    /// </summary>
    public class DataSyncClassElement : ConfigurationElement
    {
        /// <summary>
        /// Required here but not a key, since each DataSyncClassElement stands once, under its own
        /// property of a process.
        /// </summary>
        [ConfigurationProperty("name", IsRequired = true)]
        public string Name { get { return (string)this["name"]; } }

        [ConfigurationProperty("type", IsRequired = true)]
        public string Type { get { return (string)this["type"]; } }

        [ConfigurationProperty("connectionString", DefaultValue = "")]
        public string ConnectionString { get { return (string)this["connectionString"]; } }

        [ConfigurationProperty("providerName", DefaultValue = "")]
        public string ProviderName { get { return (string)this["providerName"]; } }

        /// <summary>
        /// The parameter list handed to the created class; reading it when the element is absent
        /// gives an empty collection, not null.
        /// </summary>
        [ConfigurationProperty("dataSyncParameters")]
        public DataSyncParameters DataSyncParameters { get { return (DataSyncParameters)this["dataSyncParameters"]; } }
    }

    /// <summary>
    /// DataSource, DataDestination and EventProvider share one schema; the separate types only give
    /// each process property its own declared type.
    /// </summary>
    public class DataSource : DataSyncClassElement { }

    public class DataDestination : DataSyncClassElement { }

    public class EventProvider : DataSyncClassElement { }

    public class DataSyncProcess : ConfigurationElement
    {
        /// <summary>
        /// Keys the process within dataSyncProcesses, and is the name a businessUnitDataSyncProcess
        /// entry matches.
        /// </summary>
        [ConfigurationProperty("name", IsRequired = true, IsKey = true)]
        public string name { get { return (string)this["name"]; } }

        /// <summary>
        /// A process without an enabled attribute counts as enabled.
        /// </summary>
        [ConfigurationProperty("enabled", DefaultValue = true)]
        public bool Enabled { get { return (bool)this["enabled"]; } }

        /// <summary>
        /// All three children are required, so a process missing any of them fails when the section
        /// loads.
        /// </summary>
        [ConfigurationProperty("dataSource", IsRequired = true)]
        public DataSource DataSource { get { return (DataSource)this["dataSource"]; } }

        [ConfigurationProperty("dataDestination", IsRequired = true)]
        public DataDestination DataDestination { get { return (DataDestination)this["dataDestination"]; } }

        [ConfigurationProperty("eventProvider", IsRequired = true)]
        public EventProvider EventProvider { get { return (EventProvider)this["eventProvider"]; } }
    }

    [ConfigurationCollection(typeof(DataSyncProcess), AddItemName = "dataSyncProcess")]
    public class DataSyncProcesses : DataSyncElementCollection<DataSyncProcess>
    {
        public DataSyncProcesses() : base("name") { }
    }

    /// <summary>
    /// Root of the dataSyncConfiguration section; its dataSyncProcesses child must be present.
    /// </summary>
    public class DataSyncConfiguration : ConfigurationSection
    {
        [ConfigurationProperty("dataSyncProcesses", IsRequired = true)]
        public DataSyncProcesses DataSyncProcesses { get { return (DataSyncProcesses)this["dataSyncProcesses"]; } }
    }

    public class BusinessUnit : ConfigurationElement
    {
        /// <summary>
        /// Business units are keyed by code rather than by name.
        /// </summary>
        [ConfigurationProperty("code", IsRequired = true, IsKey = true)]
        public string Code { get { return (string)this["code"]; } }
    }

    [ConfigurationCollection(typeof(BusinessUnit), AddItemName = "businessUnit")]
    public class BusinessUnits : DataSyncElementCollection<BusinessUnit>
    {
        public BusinessUnits() : base("code") { }
    }

    /// <summary>
    /// The business units a data-sync process of the same name runs for.
    /// </summary>
    public class BusinessUnitDataSyncProcess : ConfigurationElement
    {
        [ConfigurationProperty("name", IsRequired = true, IsKey = true)]
        public string name { get { return (string)this["name"]; } }

        /// <summary>
        /// Required, so every business-unit entry must list its units, even if there is only one.
        /// </summary>
        [ConfigurationProperty("businessUnits", IsRequired = true)]
        public BusinessUnits BusinessUnits { get { return (BusinessUnits)this["businessUnits"]; } }
    }

    [ConfigurationCollection(typeof(BusinessUnitDataSyncProcess), AddItemName = "businessUnitDataSyncProcess")]
    public class BusinessUnitDataSyncProcesses : DataSyncElementCollection<BusinessUnitDataSyncProcess>
    {
        public BusinessUnitDataSyncProcesses() : base("name") { }
    }

    public class BusinessUnitDataSyncConfiguration : ConfigurationSection
    {
        /// <summary>
        /// Root of the businessUnitDataSyncConfiguration section, holding one entry per process
        /// name.
        /// </summary>
        [ConfigurationProperty("businessUnitDataSyncProcesses", IsRequired = true)]
        public BusinessUnitDataSyncProcesses BusinessUnitDataSyncProcesses { get { return (BusinessUnitDataSyncProcesses)this["businessUnitDataSyncProcesses"]; } }
    }
}
