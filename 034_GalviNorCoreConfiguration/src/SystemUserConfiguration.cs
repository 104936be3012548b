/*
 * Maps a configured system user element onto ISystemUser by reading its id, userName and password
 * attributes, all of which are required.
 */
using System.Configuration;
using GalviNor.Core.Sys;

namespace GalviNor.Core.Configuration
{
    public class SystemUserConfiguration : ConfigurationElement, ISystemUser
    {
        [ConfigurationProperty("id", IsRequired = true, IsKey = true)]
        public string Id
        {
            get { return this["id"] as string; }
        }

        /// <summary>
        /// Both id and userName are marked as keys, so together they identify the element.
        /// </summary>
        [ConfigurationProperty("userName", IsRequired = true, IsKey = true)]
        public string UserName
        {
            get { return this["userName"] as string; }
        }

        [ConfigurationProperty("password", IsRequired = true)]
        public string Password
        {
            get { return this["password"] as string; }
        }
    }
}
