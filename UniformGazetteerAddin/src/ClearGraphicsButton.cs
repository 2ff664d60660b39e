using ESRI.ArcGIS.Desktop.AddIns;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// Removes the located results from the map.
    /// </summary>
    public class ClearGraphicsButton : Button
    {
        protected override void OnClick()
        {
            UniformGazExtension.Current.ClearGraphics();
        }
    }
}
