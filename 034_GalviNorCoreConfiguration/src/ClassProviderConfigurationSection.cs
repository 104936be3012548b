/*
 * Turns the configured providers into one container of classes, with each class stored under its
 * provider's name so callers can look classes up by provider.
 */
using System;
using System.Configuration;
using GalviNor.Core.Runtime;

namespace GalviNor.Core.Configuration
{
    public class ClassProviderConfigurationSection : ConfigurationSection, IClassProvider
    {
        [ConfigurationProperty("providers", IsRequired = true)]
        public ClassProviderCollectionConfiguration Providers
        {
            get { return this["providers"] as ClassProviderCollectionConfiguration; }
        }

        public IObjectContainer<IClass> GetObjectContainer()
        {
            IObjectContainer<IClass> cc = new ObjectContainer<IClass>();

            foreach (ClassProviderConfiguration cpc in Providers)
            {
                String name;
                // A blank name is allowed only when there is a single provider, which then goes
                // under Default.Container. If there are two providers and one has no name, the
                // loop throws when it reaches that one and no container is returned. Names are
                // trimmed, so " main " is stored as "main".
                if (!String.IsNullOrWhiteSpace(cpc.Name))
                    name = cpc.Name.Trim();
                else if (Providers.Count == 1)
                    name = Default.Container;
                else
                    throw new Exception(GetType().FullName + " Exception. You must specify the provider name property.");
                foreach (IClass c in cpc.Classes)
                {
                    cc.SetObject(name, c);
                }
            }
            return cc;
        }
    }
}
