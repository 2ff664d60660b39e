using ESRI.ArcGIS.Desktop.AddIns;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// The editable combo the query is typed into.
    /// </summary>
    public class LocatorSearchQuery : ESRI.ArcGIS.Desktop.AddIns.ComboBox
    {
        /// <summary>
        /// Reference to the current instance (Singleton pattern)
        /// </summary>
        public static LocatorSearchQuery Current { get; private set; }

        public LocatorSearchQuery()
        {
            LocatorSearchQuery.Current = this;
        }

        /// <summary>
        /// Get the text typed in
        /// </summary>
        public string TextValue
        {
            get
            {
                return Value;
            }
        }
    }
}
