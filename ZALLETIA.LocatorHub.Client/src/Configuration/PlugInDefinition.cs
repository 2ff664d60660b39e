using System;
using System.Reflection;
using System.IO;

namespace ZALLETIA.LocatorHub.Client.Configuration
{
    /// <summary>
    /// Provides properties that define the details of an available plug-in.
    /// </summary>
    /// <remarks>
    /// Plug-ins are registered automatically when a <see cref="PlugInStore"/> object
    /// is instantiated
    /// </remarks>
    public class PlugInDefinition
    {
        /// <summary>
        /// Only _Version gets the empty-string initializer; the other three strings start as null
        /// until the constructor runs.
        /// </summary>
        private string _Id, _Name, _Description, _Version = "";
        private Type _LocatorPropertyType;
        private Type _LocatorType;
        private string _AssemblyFolder, _AssemblyFileName;

        public PlugInDefinition(string inName, string inDescription, Type inPropertyDescriberTypeInstance, Type inLocatorType, string inAssemblyFolder, string inAssemblyFileName, string inVersion)
        {
            // The Id uses the full, unreplaced folder, so two definitions of the same type loaded
            // from different folders get different Ids.
            _Id = Path.Combine(inAssemblyFolder, inAssemblyFileName) + "; " + inLocatorType.FullName;
            _AssemblyFileName = inAssemblyFileName;
            // The versioned common plug-in folder is swapped for the "<LOCATOR_PLUGIN_FOLDER>"
            // token so saved settings stay valid when that folder moves; TypeLoadDefinition swaps
            // the token back. The match is case-sensitive, so a folder spelled with other casing
            // is kept as is.
            _AssemblyFolder = inAssemblyFolder.Replace(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles), "ZALLETIA\\Locator4\\PlugIns\\" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()), "<LOCATOR_PLUGIN_FOLDER>");
            _Name = inName;
            _Description = inDescription;
            _LocatorPropertyType = inPropertyDescriberTypeInstance;
            _LocatorType = inLocatorType;
            _Version = inVersion;
        }

        /// <summary>
        /// The version of the plug-in as supplied when the
        /// definition was created.
        /// </summary>
        /// <remarks>
        /// This version number can be used when error reporting.  It should provide 
        /// some level of certainty about the version thay you are testing with.
        /// </remarks>
        public string Version
        {
            get { return _Version; }
        }

        /// <summary>
        /// Gets the generated ID for the plug in.
        /// </summary>
        /// <remarks>
        /// The ID is generated using the following logic:
        /// 
        /// assemblyPathAndFilename + "; " + TypeName
        /// 
        /// </remarks>
        public string Id
        {
            get { return _Id; }
        }

        /// <summary>
        /// Gets the name of the plug in, as defined by the LocatorPlugIn Attribute.
        /// </summary>
        public string Name
        {
            get { return _Name; }
        }

        /// <summary>
        /// Gets the description of the plug in, as defined 
        /// by the LocatorPlugIn Attribute
        /// </summary>
        public string Description
        {
            get { return _Description; }
        }

        /// <summary>
        /// Gets the type of the associated property class
        /// for the plug in.
        /// </summary>
        /// <remarks>
        /// Every plug in should include a property
        /// describer class that contains all the properties
        /// required to configure the plug in.
        /// 
        /// A client may wish to display a user interface that
        /// allows the user to edit the settings.
        /// </remarks>
        public Type PropertyDefinitionType
        {
            get { return _LocatorPropertyType; }
        }

        /// <summary>
        /// Gets the type of the plug in.
        /// </summary>
        /// <remarks>
        /// This call will return a System.Type object for the 
        /// type of the plug in.  For locator plugins, the corresponding
        /// BASE type is as follows:
        /// 
        /// ZALLETIA.LocatorHub.PlugIns.ILocator (Locator)
        /// 
        /// ZALLETIA.LocatorHub.PlugIns.ILocatorCoordinateConversion (Coordinate Conversion)
        /// </remarks>
        public Type PlugInType
        {
            get { return _LocatorType; }
        }

        /// <summary>
        /// Gets the parent, base assembly file folder.
        /// </summary>
        public string AssemblyFolder
        {
            get { return _AssemblyFolder; }
        }

        /// <summary>
        /// The fully qualified type name of the plug-in
        /// </summary>
        public string TypeName
        {
            get
            {
                return _LocatorType.FullName;
            }
        }

        /// <summary>
        /// The filename of the assembly in which the
        /// plug-in type is defined. The filename does 
        /// NOT contain path information.
        /// </summary>
        public string AssemblyFileName
        {
            get
            {
                return _AssemblyFileName;
            }
        }
    }
}
