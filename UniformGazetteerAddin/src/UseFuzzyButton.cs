using ESRI.ArcGIS.Desktop.AddIns;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// One of a pair with UseStandardButton; both read and write the single UseFuzzy setting.
    /// </summary>
    public class UseFuzzyButton : Button
    {
        public UseFuzzyButton()
        {
            Checked = UniformGazConfiguration.Current.UseFuzzy;
        }

        protected override void OnClick()
        {
            Checked = true;
            UniformGazConfiguration.Current.UseFuzzy = true;
            UniformGazConfiguration.Current.Save();
        }

        protected override void OnUpdate()
        {
            Checked = UniformGazConfiguration.Current.UseFuzzy;
        }
    }
}
