/*
 * Serves UI translations and system lookup data. The localization methods read string resources
 * from a separately loaded localization assembly through a ResourceManager, keyed by culture name,
 * and every overload funnels into GetLocalizationResources(culture, specificWords). The data
 * methods build an Enterprise Library SqlDatabase from the configured connection string named by
 * ConnString and pass it to SystemRepository instances. The constructor calls Initialize, so those
 * repositories exist before any data method runs.
 */
using SysEntities = JalriNo.Domain.Sys.Entities;

using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Text;
using JalriNo.Application.Core;
using JalriNo.Domain.Sys.Entities;
using JalriNo.Infra.Data.System;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;

namespace JalriNo.Application.Sys
{
    public class SystemAppService : ISystemAppService
    {
        /// <summary>
        /// Name of an entry in the application's connectionStrings configuration, not a raw
        /// connection string: each data method looks it up through ConfigurationManager, and it is
        /// also passed to every repository.
        /// </summary>
        protected string ConnString;

        protected SystemRepository<TimeFrequency> TimeFrequencyRepository;

        protected SystemRepository<Property> PropertyRepository;

        protected SystemRepository<PropertyValue> PropertyValueRepository;
        
        public SystemAppService(string connectionString)
        {
            ConnString = connectionString;
            Initialize();
        }

        /// <summary>
        /// Builds one LocalizationResources per culture, in the order given, each limited to the
        /// same word list; for example, cultures ["en-US","fr-FR"] with ["Save"] give two entries
        /// holding one pair each.
        /// </summary>
        public List<SysEntities.LocalizationResources> GetLocalizationMultipleResources(List<string> cultures, List<string> specificWords)
        {
            List<SysEntities.LocalizationResources> UIResources = new List<SysEntities.LocalizationResources>();
            foreach (string culture in cultures)
            {
                UIResources.Add(GetLocalizationResources(culture, specificWords));
            }
            return UIResources;
        }

        /// <summary>
        /// An empty word list makes each culture carry every resource key.
        /// </summary>
        public List<SysEntities.LocalizationResources> GetLocalizationMultipleResources(List<string> cultures)
        {
            List<string> specificWords = new List<string>();
            return GetLocalizationMultipleResources(cultures, specificWords);
        }

        public SysEntities.LocalizationResources GetLocalizationResources(string culture, List<string> specificWords)
        {
            // Assembly-qualified name; if the localization assembly cannot be resolved, GetType
            // returns null and Assembly.GetAssembly throws ArgumentNullException.
            Type type = System.Type.GetType("JalriNo.Localization.JalriNoLocalization, JalriNo.Localization");
            ResourceManager resMgr = new ResourceManager("JalriNo.Localization.JalriNoLocalization", Assembly.GetAssembly(type));
            SysEntities.LocalizationResources UIResources = new SysEntities.LocalizationResources();

            UIResources.culture = culture;
            UIResources.Dictionary = new List<System.Collections.Generic.KeyValuePair<string, string>>();
            // An empty list selects the name of every public property of the localization type as
            // a key; a null list throws here because Count is read directly.
            if (specificWords.Count == 0)
            {
                foreach (PropertyInfo field in type.GetProperties().ToList())
                {
                    string translatedValue = string.Empty;
                    // An invalid culture name makes the CultureInfo constructor throw; a key with
                    // no resource yields null from GetString, and that null is stored as the
                    // pair's value.
                    translatedValue = resMgr.GetString(field.Name, new CultureInfo(culture));
                    UIResources.Dictionary.Add(new System.Collections.Generic.KeyValuePair<string, string>(field.Name, translatedValue));
                }    
            }
            else
            {
                foreach(string specificWord in specificWords)
                {
                    string translatedValue = string.Empty;
                    // Word order and duplicates carry straight into the dictionary, since each
                    // requested word becomes its own pair.
                    translatedValue = resMgr.GetString(specificWord, new CultureInfo(culture));
                    UIResources.Dictionary.Add(new System.Collections.Generic.KeyValuePair<string, string>(specificWord, translatedValue));
                }
            }
            
            return UIResources;
        }

        public SysEntities.LocalizationResources GetLocalizationResources(string culture)
        {
            List<string> specificWords = new List<string>();
            return GetLocalizationResources(culture, specificWords);
        }

        public List<SysEntities.TimeFrequency> GetTimeFrequencies()
        {
            // An unknown name makes the indexer return null, so reading ConnectionString throws
            // NullReferenceException.
            Database mainDb = new SqlDatabase(ConfigurationManager.ConnectionStrings[ConnString].ConnectionString);
            var frequencies = new List<TimeFrequency>();
            using (DbConnection connection = mainDb.CreateConnection())
            {
                connection.Open();
                frequencies = TimeFrequencyRepository.GetAll(mainDb);
            }
            return frequencies;
        }

        public List<Property> GetSysProperties()
        {
            Database mainDb = new SqlDatabase(ConfigurationManager.ConnectionStrings[ConnString].ConnectionString);
            var properties = new List<Property>();
            using (DbConnection connection = mainDb.CreateConnection())
            {
                connection.Open();
                properties = PropertyRepository.GetAll(mainDb);
            }
            return properties;
        }

        public List<PropertyValue> GetSysPropertiesValues(int BusinessUnitStructureId)
        {
            Database mainDb = new SqlDatabase(ConfigurationManager.ConnectionStrings[ConnString].ConnectionString);
            var properties = new List<PropertyValue>();
            using (DbConnection connection = mainDb.CreateConnection())
            {
                connection.Open();
                // Only values for the given business unit structure id are requested, through
                // GetSpecific rather than GetAll.
                properties = PropertyValueRepository.GetSpecific(mainDb, BusinessUnitStructureId);
            }
            return properties;
        }

        /// <summary>
        /// Public and called from the constructor; calling it again replaces all three repositories
        /// with new ones built from the current ConnString.
        /// </summary>
        public void Initialize()
        {
            TimeFrequencyRepository = new SystemRepository<TimeFrequency>(ConnString);
            PropertyRepository = new SystemRepository<Property>(ConnString);
            PropertyValueRepository = new SystemRepository<PropertyValue>(ConnString);
        }
    }
}
