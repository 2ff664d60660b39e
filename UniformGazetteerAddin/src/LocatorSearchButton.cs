/*
 * Button that starts a search through the extension's RunSearch. Any exception it throws is shown
 * to the user through ShowError instead of propagating to the host application.
 */
using ESRI.ArcGIS.Desktop.AddIns;
using System;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// Perform search button
    /// </summary>
    public class LocatorSearchButton : ESRI.ArcGIS.Desktop.AddIns.Button
    {
        /// <summary>
        /// Perform Search
        /// </summary>
        protected override void OnClick()
        {
            try
            {
                UniformGazExtension.Current.RunSearch();
            }
            catch (Exception e)
            {
                UniformGazExtension.ShowError(e);
            }
        }
    }
}
