/*
 * Toggle button that selects standard matching by clearing the shared UseFuzzy setting and saving
 * it, and shows itself checked whenever that setting is false.
 */
using ESRI.ArcGIS.Desktop.AddIns;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// Checked when UseFuzzy is false; paired with UseFuzzyButton.
    /// </summary>
    public class UseStandardButton : Button
    {
        public UseStandardButton()
        {
            Checked = !UniformGazConfiguration.Current.UseFuzzy;
        }

        protected override void OnClick()
        {
            Checked = true;
            UniformGazConfiguration.Current.UseFuzzy = false;
            UniformGazConfiguration.Current.Save();
        }

        protected override void OnUpdate()
        {
            // Recomputed on each update so this button stays opposite to UseFuzzyButton.
            Checked = !UniformGazConfiguration.Current.UseFuzzy;
        }
    }
}
