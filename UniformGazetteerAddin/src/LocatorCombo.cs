/*
 * Fills a combo box with the names of the configured locators and keeps a map from each name to
 * its GazId. Populate reselects the locator whose GazId equals the saved LastLocatorId; if none
 * matches, it selects the first locator. When the user changes the selection, the chosen GazId is
 * saved to the shared configuration and TargetSelect is refilled for the locator at the same
 * index. The constructor publishes the instance through Current.
 */
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;
using System.Collections.Generic;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// Locator Lookup Combo
    /// </summary>
    public class LocatorCombo : ESRI.ArcGIS.Desktop.AddIns.ComboBox
    {
        /// <summary>
        /// Reference to the current instance (Singleton pattern)
        /// </summary>
        public static LocatorCombo Current { get; private set; }

        private List<string> _Items = new List<string>();
        private Dictionary<string,string> _Ids = new Dictionary<string,string>();

        /// <summary>
        /// Constructor
        /// </summary>
        public LocatorCombo()
        {
            LocatorCombo.Current = this;
            Populate();
        }

        /// <summary>
        /// Get the currently selected Index
        /// </summary>
        public int SelectedIndex
        {
            get
            {
                if (string.IsNullOrEmpty(Value))
                {
                    return -1;
                }
                // IndexOf returns the first matching name. Because _Items is filled in the same
                // order as the configured Locators list, the result is the index that TargetSelect
                // uses to look up the locator.
                return _Items.IndexOf(Value);
            }
        }

        /// <summary>
        /// Get the currently selected Text
        /// </summary>
        public string TextValue
        {
            get
            {
                return Value;
            }
       }

        /// <summary>
        /// Populate the combo
        /// </summary>
        public void Populate()
        {
            var checkPosition = -1;
            _Items = new List<string>();
            _Ids = new Dictionary<string,string>();
            List<OnlineLocator> onlineLocators = UniformGazConfiguration.Current.Locators;
            string lastLocatorId = UniformGazConfiguration.Current.LastLocatorId;

            Clear();

            int lastLocatorPosition = -1;
            int onlineLocatorsCount = 0;
            int selectedLocatorPosition = -1;

            foreach (var onlineLocator in onlineLocators)
            {
                _Items.Add(onlineLocator.Name);
                // Dictionary.Add throws on a repeated Name, so two locators with the same name
                // stop Populate at the second one.
                _Ids.Add(onlineLocator.Name, onlineLocator.GazId);
                checkPosition = Add(onlineLocator.Name);

                if (onlineLocatorsCount == 0)
                {
                    selectedLocatorPosition = checkPosition;
                }

                if (lastLocatorId == onlineLocator.GazId)
                {
                    lastLocatorPosition = checkPosition;
                }

                onlineLocatorsCount++;
            }

            // Example: locators A (GazId "1") and B (GazId "2") with LastLocatorId "2" select B.
            // With LastLocatorId "9" nothing matches, so A, the first entry, is selected. With no
            // locators, nothing is selected.
            if (lastLocatorPosition != -1)
            {
                Select(lastLocatorPosition);
            }
            else if (onlineLocators.Count > 0)
            {
                Select(selectedLocatorPosition);
            }
        }

        private OnlineLocator Items { get; set; }

        protected override void OnUpdate()
        {
            ICommandBars bars = ArcMap.Application.Document.CommandBars;
            ICommandItem item = bars.Find(ThisAddIn.IDs.LocatorCombo, true, false);
            if (item != null)
            {
                // The style is assigned only when it differs, so most updates leave it untouched.
                if (item.Style != esriCommandStyles.esriCommandStyleIconAndText)
                {
                    item.Style = esriCommandStyles.esriCommandStyleIconAndText;
                }
            }
        }

        /// <summary>
        /// Update the Target list when the Locator changes
        /// </summary>
        /// <param name="cookie"></param>
        protected override void OnSelChange(int cookie)
        {
            base.OnSelChange(cookie);
            // The id is saved before the targets are refilled, so the next session reselects this
            // locator.
            UniformGazConfiguration.Current.LastLocatorId = _Ids[Value];
            UniformGazConfiguration.Current.Save();
            TargetSelect.Current.Populate(SelectedIndex);
        }
    }
}
