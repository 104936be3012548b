/*
 * Reads a service bus configuration section with an optional system user and required services and
 * classes collections, and turns it into a container of IClass entries. GetObjectContainer walks
 * each configured service, finds the first class whose Name equals the service's ClassName, and
 * registers a new Class carrying the service's name with that class's type and parameters. A
 * service whose class name matches no class is skipped and adds nothing.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;

using GalviNor.Core.Configuration;
using GalviNor.Core.Exceptions;
using GalviNor.Core.Runtime;
using GalviNor.Core.Text;

namespace GalviNor.Core.Services.Configuration
{
    public class ServiceBusConfigurationSection : ConfigurationSection, IClassProvider, IObjectProvider<IClass>
    {
        [ConfigurationProperty("systemUser", IsRequired = false)]
        public SystemUserConfiguration SystemUser
        {
            get { return this["systemUser"] as SystemUserConfiguration; }
        }

        [ConfigurationProperty("services", IsRequired = true)]
        public ServicesCollectionConfiguration Services
        {
            get { return this["services"] as ServicesCollectionConfiguration; }
        }

        [ConfigurationProperty("classes", IsRequired = true)]
        public ClassesCollectionConfiguration Classes
        {
            get { return this["classes"] as ClassesCollectionConfiguration; }
        }

        /// <summary>
        /// Example: a service named Orders whose class name is OrderHandler yields one entry named
        /// Orders, with OrderHandler's Type and Parameters.
        /// </summary>
        public IObjectContainer<IClass> GetObjectContainer()
        {
            IObjectContainer<IClass> objContainer = new ObjectContainer<IClass>();

            foreach (ServiceConfiguration serviceItem in Services)
            {
                IEnumerable<IClass> classes = Classes.Cast<IClass>();
                // The comparison is exact and case-sensitive, and if several classes share a name,
                // only the first one in the collection is used.
                IClass serviceClass = classes.Where(item => item.Name == serviceItem.ClassName).FirstOrDefault();

                if (serviceClass != null)
                {
                    IClass classInstance = new Class
                                               {
                                                   Name = serviceItem.Name,
                                                   Type = serviceClass.Type,
                                                   Parameters = serviceClass.Parameters
                                               };

                    objContainer.SetObject(classInstance);
                }
            }

            return objContainer;
        }                
    }
}
