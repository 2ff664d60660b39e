/*
 * Combo box listing the search targets supported by one locator from the configuration. Populate
 * scans the locator's Targets strings, adds one fixed-order entry for each recognised string, and
 * preselects Address when present. LocatorCombo calls it with the newly selected index, and the
 * constructor fills it for the first locator.
 */
using ESRI.ArcGIS.Desktop.AddIns;
using System.Collections.Generic;
using UniformGazetteerAddin.Properties;

namespace UniformGazetteerAddin
{
    public class TargetSelect : ESRI.ArcGIS.Desktop.AddIns.ComboBox
    {
        private List<string> _Items = new List<string>();
        private Dictionary<string, string> _Ids = new Dictionary<string, string>();

        /// <summary>
        /// Constructor
        /// </summary>
        public TargetSelect() 
        {
            TargetSelect.Current = this;
            Populate(0);
        }

        public static TargetSelect Current { get; set; }

        /// <summary>
        /// Get the currently selected Target name
        /// </summary>
        public string TextValue
        {
            get
            {
                return Value;
            }
        }


        /// <summary>
        /// Populate the Target list
        /// </summary>
        public void Populate(int selectedLocator)
        {
            try
            {
                // An index outside Locators, including any index when the list is empty, throws
                // here, and the catch leaves the combo cleared.
                var thisLocator = UniformGazConfiguration.Current.Locators[selectedLocator];
                Clear();
                int checkPosition = -1;

                bool hadAdd = false;
                bool hadPost = false;
                bool hadPlace = false;
                bool hadStreet = false;

                // Only these four lowercase strings are recognised; other strings are ignored and
                // repeats collapse to a single entry.
                foreach (string target in (thisLocator.Targets)) {
                    if (target == "address") hadAdd = true;
                    else if (target == "placename") hadPlace = true;
                    else if (target == "postcode") hadPost = true;
                    else if (target == "street") hadStreet = true;
                }


                // Entries are always added in the order Address, Placename, Postcode, Street,
                // whatever the order of Targets. Only the cookie for Address is kept, so without
                // it nothing is selected.
                if (hadAdd)
                {
                    checkPosition = base.Add("Address");
                }
                if (hadPlace)
                {
                    base.Add("Placename");
                }
                if (hadPost)
                {
                    base.Add("Postcode");
                }
                if (hadStreet)
                {
                    base.Add("Street");
                }

                if (checkPosition != -1)
                {
                    Select(checkPosition);
                }
            }
            catch
            {
                Clear();
            }
        }
    }
}
