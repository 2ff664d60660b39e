using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.esriSystem;
using System;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// Internal struct used to manage the registration of this Add-In as a Code Module
    /// and retain various Static Values
    /// </summary>
    static class ThisAddIn
    {
        /// <summary>
        /// The Add-In ID is globally unique, generated via 'guidgen.exe'
        /// </summary>
        internal static string Name
        {
            // Name shown for the add-in.
            get { return "Uniform Gazetteer Addin"; }
        }

        /// <summary>
        /// Identifier of this add-in; changing it makes ArcMap treat it as a different add-in.
        /// </summary>
        internal static string AddInID
        {
            get { return "{8301caa9-0d88-4aa4-8565-61f5044fa2c7}"; }
        }


        internal static string Company
        {
            get { return "Contoso Mapping"; }
        }
        
        /// <summary>
        /// The version must be an explicit number
        /// </summary>
        internal static string Version
        {
            get { return "1.1"; }
        }
        
        /// <summary>
        /// The Extension Description
        /// </summary>
        internal static string Description
        {
            get { return "Provides Access to Uniform Gazetteers"; }
        }
        
        /// <summary>
        /// The original author of the Extension
        /// </summary>
        internal static string Author
        {
            get { return "Contoso Mapping"; }
        }
        
        /// <summary>
        /// The update date of the extension
        /// </summary>
        internal static string Date
        {
            get { return "07/07/2015"; }
        }
        
        /// <summary>
        /// Utility helper to convert a string to UID
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        internal static UID ToUID(this string id)
        {
            // Wraps a command or extension ID string in an ArcObjects UID for lookups.
            UID uid = new UIDClass();
            uid.Value = id;
            return uid;
        }

        /// <summary>
        /// Contains all the ID's of the toolbars, buttons and combo boxes which 
        /// make up the toolbar UI
        /// </summary>
        internal class IDs
        {
            /// <summary>
            /// These IDs must match those declared in the add-in configuration, or Find and
            /// registration fail.
            /// </summary>
            internal static string ConfigureLocatorsButton { get { return "ESRI_UK_UniformGaz_ConfigureLocatorsButton"; } }

            internal static string LocatorSearchQuery { get { return "ESRI_UK_UniformGaz_LocatorSearchQuery"; } }

            /// <summary>
            /// LocatorCombo.OnUpdate looks itself up on the command bars with this ID.
            /// </summary>
            internal static string LocatorCombo { get { return "ESRI_UK_UniformGaz_LocatorCombo"; } }

            /// <summary>
            /// The property name and the ID string differ; the string is what the host matches.
            /// </summary>
            internal static string LocatorSearchButton { get { return "ESRI_UK_UniformGaz_PerformSearchButton"; } }

            internal static string ClearGraphicsButton { get { return "ESRI_UK_UniformGaz_ClearGraphicsButton"; } }

            internal static string UseFuzzyButton { get { return "ESRI_UK_UniformGaz_UseFuzzyButton"; } }

            internal static string UseStandardButton { get { return "ESRI_UK_UniformGaz_UseStandardButton"; } }
           
            internal static string PanMapButton { get { return "ESRI_UK_UniformGaz_PanButton"; } }

            internal static string UseZoomButton { get { return "ESRI_UK_UniformGaz_UseZoomButton"; } }

            internal static string TargetSelect { get { return "ESRI_UK_UniformGaz_TargetSelect"; } }

            internal static string FlashButton { get { return "ESRI_UK_UniformGaz_Flash"; } }

            internal static string CalloutButton { get { return "ESRI_UK_UniformGaz_Callout"; } }

            internal static string UniformGazExtension { get { return "ESRI_UK_UniformGaz_UniformGazExtension"; } }
        }
    }
}
