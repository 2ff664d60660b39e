/*
 * Toolbar button shown checked while UseFlash is false; clicking it clears UseFlash and saves the
 * configuration at once.
 */
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.Geometry;
using System.Windows.Forms;
using UniformGazetteerAddin.Properties;

namespace UniformGazetteerAddin
{
    public class CalloutButton : ESRI.ArcGIS.Desktop.AddIns.Button
    {
       
        public CalloutButton()
        {
            Checked = !UniformGazConfiguration.Current.UseFlash;
        }

        protected override void OnClick()
        {
            Checked = true;
            UniformGazConfiguration.Current.UseFlash = false;
            UniformGazConfiguration.Current.Save();
        }

        protected override void OnUpdate()
        {
            // This is re-read on every update, so the button unchecks as soon as another button
            // sets UseFlash to true.
            Checked = !UniformGazConfiguration.Current.UseFlash;
        }
    }
}
