/*
 * Supplies setting containers. The static Instance chooses the factory to use from a named
 * configuration section, and the instance method Create fills a container from the application's
 * appSettings.
 */
using System;
using System.Configuration;
using GalviNor.Core.Runtime;

namespace GalviNor.Core.Configuration
{
    public class SettingContainerFactory : ISettingContainerFactory
    {
        public SettingContainerFactory()
        {
        }

        public static ISettingContainerFactory Instance(string settingsConfigSection)
        {
            object settingsConfigurationSection = ConfigurationManager.GetSection(settingsConfigSection);
            if (settingsConfigurationSection == null)
                throw new Exception("SettingContainerFactory.Instance(configSection) Exception. There is not Settings Configuration Section (Section Name '" + settingsConfigSection + "')");
            // The section must implement IClassProvider or the cast throws. Only the first
            // configured class is used, and the object built from it must itself be an
            // ISettingContainerFactory.
            IClass cl = ((IClassProvider)settingsConfigurationSection).GetObjectContainer().GetFirst();
            return (ISettingContainerFactory)new RuntimeObject(cl).Object;
        }

        public IObjectContainer<ISetting> Create()
        {
            IObjectContainer<ISetting> sc = new ObjectContainer<ISetting>();
            if (ConfigurationManager.AppSettings != null)
                for (int i = 0; i < ConfigurationManager.AppSettings.Count; i++)
                {
                    Setting st = new Setting();
                    st.Name = ConfigurationManager.AppSettings.GetKey(i);
                    st.Value = ConfigurationManager.AppSettings.Get(i);
                    // Each appSettings entry becomes a Setting in index order, named by its key
                    // and holding its value.
                    sc.SetObject(st);
                }
            return sc;
        }
    }
}
