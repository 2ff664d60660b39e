using System;
using System.Configuration;

namespace ZALLETIA.LocatorHub.Client.Configuration
{
    /// <summary>
    /// Configuration section for Server Wide settings
    /// </summary>
    public class CacheProviderConfigSection : ConfigurationSection
    {

        /// <summary>
        /// The Type Of Cache that is going to be supported either on the client or server - loads the
        /// appropraite default cache for each chocie - or custom for any plug in.
        /// </summary>
        [ConfigurationProperty("TypeOfCache", IsRequired = true)]
        public ChoiceOfCacheProvider TypeOfCache
        {
            // Required, so a LocatorCacheProvider section without TypeOfCache fails when
            // configuration is read.
            get { return (ChoiceOfCacheProvider)this["TypeOfCache"]; }
            set { this["TypeOfCache"] = value; }
        }

        /// <summary>Name values of Assembly (no path) that supports the PlugInConfiguration class - as else the configuration
        /// of the plug-in may fail to deserialise as the correct type...</summary>
        [ConfigurationProperty("AssemblyName", IsRequired = false)]
        public string AssemblyName
        {
            // Only read when TypeOfCache is neither default choice; the default caches ignore it.
            get { return (string)this["AssemblyName"]; }
            set { this["AssemblyName"] = value; }
        }

        /// <summary>Full type name (including namespace) that supports the PlugInConfiguration class - as else the configuration
        /// of the plug-in may fail to deserialise as the correct type...</summary>
        [ConfigurationProperty("TypeName", IsRequired = false)]
        public string TypeName
        {
            get { return (string)this["TypeName"]; }
            set { this["TypeName"] = value; }
        }

        /// <summary>
        /// This is the full folder path (although it could be "." for local assemblies) that links to the assembly
        /// that contains the definition...
        /// </summary>
        [ConfigurationProperty("AssemblyFolder", IsRequired = false)]
        public string AssemblyFolder   // full file path...
        {
            // Used as the folder part only when a custom cache assembly is loaded.
            get { return (string)this["AssemblyFolder"]; }
            set { this["AssemblyFolder"] = value; }
        }
        
         /// <summary>
        /// Properties specific to the Specific provider... these look something like
        /// <PlugInSpecificProperties>
        ///   <Property Name="DBName" Value="na" />
        ///  <Property Name="StreetsTableName" Value="zalletia.streets" />
        /// </PlugInSpecificProperties>
        /// </summary>
        [ConfigurationProperty("PlugInSpecificProperties", IsRequired = false)]
        public PlugInSpecificConfig PlugInSpecificProperties
        {
            // Converted into the properties type named by the cache plug-in's
            // CacheEnginePlugInAttribute; the default caches ignore them.
            get { return (PlugInSpecificConfig)this["PlugInSpecificProperties"]; }
            set { this["PlugInSpecificProperties"] = value; }
        }
    }
}
