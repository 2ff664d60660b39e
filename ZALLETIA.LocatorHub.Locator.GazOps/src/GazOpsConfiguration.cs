using System.ComponentModel;
using ZALLETIA.LocatorHub.Client.Configuration;
using System.Drawing.Design;

namespace ZALLETIA.LocatorHub.Locator.GazOps
{
    // Configuration class for the GazOps Configuration
    public class GazOpsLocatorProperties : PlugInProperties
    {
        #region Constructors
        public GazOpsLocatorProperties() { }
        public GazOpsLocatorProperties(PlugInSpecificConfig inConfig)
            : base(inConfig)
        {
        }
        #endregion

        #region User editable properties

        GazOpsConfiguration _GazOpsDriver = null;
        /// <summary>
        /// The Name/Value pairs XML element
        /// </summary>
        [Description("The configuration for a GazOps Driver or Web Service Connection")]
        [Category("1. Definition")]
        [PropertyOrder(1)]
        [DisplayName("GazOps Configuration")]
        [PlugInProperty("GazOpsDriver", typeof(GazOpsConfigurationTypeConverter))]
        [PlugInEditor(typeof(GazOpsConfigurationUIEditor), typeof(UITypeEditor))]
        public GazOpsConfiguration GazOpsDriver
        {
            get { return _GazOpsDriver; }
            set { _GazOpsDriver = value; }
        }
        #endregion

        #region Methods (1)

        // Public Methods (1) 

        /// <summary>
        /// Called when save config, should be used to validate the custom configuration
        /// </summary>
        /// <returns>Empty string indicating success or an error as string</returns>
        public override string ValidateSettings()
        {
            string rtn = string.Empty;

            // Only a missing driver is checked; an empty ConfigurationString still passes.
            if (GazOpsDriver == null)
            {
                // A non-empty return means the settings cannot be saved.
                rtn ="There are errors with your configuration.\nPlease provide a Gazops configuration";
            }
            return rtn;
        }

        #endregion Methods
    }

    // Locator specific configuration
    public class GazOpsConfiguration
    {
        // Backing field
        private string _ConfigurationString = "";

        // Constructor
        public GazOpsConfiguration()
        {
        }

        // Property string used to hold the serialized list of arbitary configuration values,
        // internal use nly, but serialized as xml to file.
        public string ConfigurationString
        {
            // This holds the driver's serialized settings as one string; this class does not parse
            // it.
            get { return _ConfigurationString; }
            set { _ConfigurationString = value; }
        }

        // Property grid display name
        public override string ToString()
        {
            // This fixed text is shown in the property grid in place of the configuration string.
            return "(Driver)";
        }
    }
}
