/*
 * Exposes the LocatorSecurity elements as the section's unnamed default collection, so they sit
 * directly inside the section element.
 */
using System.Configuration;

namespace ZALLETIA.LocatorHub.Client.Configuration
{
	public class LocatorSecurityListConfigurationSection
		: ConfigurationSection
	{
		[ConfigurationProperty("", IsDefaultCollection = true, IsRequired = true)]
        public LocatorSecurityConfigCollection LocatorSecurity
		{
			get { return (LocatorSecurityConfigCollection)base[""]; }
		}
	}
}
