/*
 * Toolbar button shown checked while UseFlash is true, making it the opposite choice to
 * CalloutButton; clicking it sets UseFlash and saves the configuration immediately.
 */
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.Geometry;
using System.Windows.Forms;
using UniformGazetteerAddin.Properties;

namespace UniformGazetteerAddin
{
    public class FlashButton : ESRI.ArcGIS.Desktop.AddIns.Button
    {
       
        public FlashButton()
        {
            Checked = UniformGazConfiguration.Current.UseFlash;
        }

        protected override void OnClick()
        {
            Checked = true;
            UniformGazConfiguration.Current.UseFlash= true;
            UniformGazConfiguration.Current.Save();
        }

        protected override void OnUpdate()
        {
            // This is recomputed on every update, so the button unchecks when the shared flag is
            // cleared elsewhere.
            Checked = UniformGazConfiguration.Current.UseFlash;
        }
    }
}
