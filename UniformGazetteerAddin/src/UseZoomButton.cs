/*
 * Toolbar button checked while UsePan is false; clicking it clears UsePan and saves. Each update
 * re-reads the flag, so the button unchecks when pan mode is chosen elsewhere.
 */
using ESRI.ArcGIS.Desktop.AddIns;

namespace UniformGazetteerAddin
{   
    public class UseZoomButton : Button
    {
        /// <summary>
        /// Use the Zoom button
        /// </summary>
        public UseZoomButton()
        {
            Checked = !UniformGazConfiguration.Current.UsePan;
        }

        protected override void OnClick()
        {
            Checked = true;
            UniformGazConfiguration.Current.UsePan = false;
            UniformGazConfiguration.Current.Save();
        }

        protected override void OnUpdate()
        {
            Checked = !UniformGazConfiguration.Current.UsePan;
        }
    }
}
