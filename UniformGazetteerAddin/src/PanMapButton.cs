using ESRI.ArcGIS.Desktop.AddIns;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// Checked when UsePan is true; paired with UseZoomButton that shares the same flag.
    /// </summary>
    public class PanMapButton : Button
    {
        public PanMapButton()
        {
            Checked = UniformGazConfiguration.Current.UsePan;
        }

        protected override void OnClick()
        {
            Checked = true;
            UniformGazConfiguration.Current.UsePan = true;
            UniformGazConfiguration.Current.Save();
        }

        protected override void OnUpdate()
        {
            Checked = UniformGazConfiguration.Current.UsePan;
        }
    }
}
