using System;
using System.Windows.Forms;
using ZALLETIA.LocatorHub.Client;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// Runs a match and lets the user pick from its pick lists until one record is found.
    /// </summary>
    public partial class LocatorPopupForm : Form
    {
        private Locator _Locator;
        private string _MatchTerm;
        private string _Query;
        private bool _UseFuzzy;
        private int _SpatialReference;
        private MatchResult _PickList;

        public LocatorPopupForm()
        {
            InitializeComponent();
            FailReason = MatchResultCodes.NoFailure;
        }

        /// <summary>
        /// The single match found, or null.
        /// </summary>
        public MatchResult FoundRecord { get; private set; }

        /// <summary>
        /// Why the search ended without a match; NoFailure while it goes on.
        /// </summary>
        public MatchResultCodes FailReason { get; private set; }

        /// <summary>
        /// Runs the first match. A single match or a failure settles the search here, and the
        /// form need not be shown; a pick list fills the form.
        /// </summary>
        public void Setup(string matchTerm, string query, Locator locator, bool useFuzzy, string target, int spatialReference)
        {
            _MatchTerm = matchTerm;
            _Query = query;
            _Locator = locator;
            _UseFuzzy = useFuzzy;
            _SpatialReference = spatialReference;
            Text = target + ": " + query;
            Settle(_Locator.Match(matchTerm, query, useFuzzy, "", spatialReference, ""));
        }

        /// <summary>
        /// Takes in a match result: a record ends the search with OK, a pick list is shown, and
        /// anything else ends it with Abort and the reason.
        /// </summary>
        private void Settle(MatchResult result)
        {
            switch (result.TypeOfResult)
            {
                case MatchResultCodes.SingleMatch:
                    FoundRecord = result;
                    DialogResult = DialogResult.OK;
                    break;
                case MatchResultCodes.PickList:
                    _PickList = result;
                    lstPicks.Items.Clear();
                    foreach (PickItem item in result.PickListItems)
                    {
                        lstPicks.Items.Add(item.Description);
                    }
                    if (lstPicks.Items.Count > 0)
                    {
                        lstPicks.SelectedIndex = 0;
                    }
                    break;
                default:
                    // The locator's own message, such as the service's "Not Subscribed", is
                    // shown here; RunSearch shows the other reasons.
                    if (result.TypeOfResult == MatchResultCodes.CustomMessage)
                    {
                        MessageBox.Show(result.CustomMessage, "Query");
                    }
                    FailReason = result.TypeOfResult;
                    DialogResult = DialogResult.Abort;
                    break;
            }
        }

        /// <summary>
        /// Matches the picked item again with the pick list's cache id.
        /// </summary>
        private void Pick()
        {
            if (lstPicks.SelectedIndex == -1)
            {
                return;
            }
            PickItem item = _PickList.PickListItems[lstPicks.SelectedIndex];
            Settle(_Locator.Match(_MatchTerm, _Query, _UseFuzzy, item.RecordId.ToString(), _SpatialReference, _PickList.CacheIdentifier));
        }

        private void btnSelect_Click(object sender, EventArgs e)
        {
            Pick();
        }

        private void lstPicks_DoubleClick(object sender, EventArgs e)
        {
            Pick();
        }
    }
}
