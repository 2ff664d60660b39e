/*
 * Describes one locator's security settings as a configuration element. It holds a required
 * LocatorId, which is its key within LocatorSecurityConfigCollection, a TypeOfAuthentication enum
 * value and a nested collection of Access entries.
 */
using System.Configuration;


namespace ZALLETIA.LocatorHub.Client.Configuration
{
    public class LocatorSecurityConfig
        : ConfigurationElement
    {
        #region Configurable Properties
        [ConfigurationProperty("LocatorId", IsRequired = true, IsKey = true)]
        public string LocatorId
        {
            get { return (string)this["LocatorId"]; }
            set { this["LocatorId"] = value; }
        }

        [ConfigurationProperty("TypeOfAuthentication", IsRequired = true)]
        public TypeOfLocatorAuthentication TypeOfAuthentication
        {
            get { return (TypeOfLocatorAuthentication)this["TypeOfAuthentication"]; }
            set { this["TypeOfAuthentication"] = value; }
        }

        /// <summary>
        /// This nested collection is parsed from a child Authentication element through
        /// LocatorAuthenticationConfigCollection.
        /// </summary>
        [ConfigurationProperty("Authentication", IsRequired = true)]
        public LocatorAuthenticationConfigCollection Authentication
        {
            get { return (LocatorAuthenticationConfigCollection)this["Authentication"]; }
            set { this["Authentication"] = value; }
        }
        #endregion
    }
}
