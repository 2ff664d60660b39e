using System.Configuration;

namespace ZALLETIA.LocatorHub.Client.Configuration
{
    /// <summary>
    /// Configuration section for Server Wide settings
    /// </summary>
    public class CoordinateConversionConfigSection : ConfigurationSection
    {

        /// <summary>Name values of Assembly (no path) that can convert Coordinates  </summary>
        [ConfigurationProperty("AssemblyName", IsRequired = false)]
        public string AssemblyName
        {
            // Combined with AssemblyFolder and TypeName to load the converter; none of the three
            // is required here, but loading fails without them.
            get { return (string)this["AssemblyName"]; }
            set { this["AssemblyName"] = value; }
        }

        /// <summary>Full type name (including namespace) that can convert Coordinates  </summary>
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
            // Used as the folder part when the converter assembly is loaded.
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
            // These name and value pairs are passed to the plug-in's own properties type when the
            // converter is built.
            get { return (PlugInSpecificConfig)this["PlugInSpecificProperties"]; }
            set { this["PlugInSpecificProperties"] = value; }
        }
    }
}
