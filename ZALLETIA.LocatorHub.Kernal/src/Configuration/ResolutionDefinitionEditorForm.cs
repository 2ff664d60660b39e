using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace ZALLETIA.LocatorHub.Kernal.Configuration
{
    public partial class ResolutionDefinitionEditorForm : Form
    {
        public ResolutionDefinitionEditorForm(List<ResolutionDefinition> Resolutions)
        {
            InitializeComponent();
            if (Resolutions!=null)
            {
                // The copy leaves the caller's list unchanged; on OK, Resolutions is rebuilt with
                // new definitions from the grid rows.
                this.Resolutions = new List<ResolutionDefinition>(Resolutions);
            }
            else
            {
                this.Resolutions = new List<ResolutionDefinition>();
            }
        }
        #region Variable Declaration
         List<ResolutionDefinition> _Resolutions;
        #endregion

        #region Property
        internal List<ResolutionDefinition> Resolutions
        {
            get { return _Resolutions; }
            set { _Resolutions = value; }
        } 
        #endregion

        #region Private Function
        private bool GetDefinitions()
        {
            bool FlagStatement = true;
            // The list is cleared before the rows are read, so a failed read leaves it holding
            // only the rows before the bad one.
            Resolutions.Clear();
            foreach (DataGridViewRow row in ResolutionDefinitionDataGridView.Rows)
            {
                // A non-numeric or empty Rank cell throws here; OKButton_Click swallows it and the
                // dialog stays open.
                int Rank = int.Parse(row.Cells["Rank"].Value.ToString());
                // Ranks must lie within 0 to 100 inclusive; the first row outside that range stops
                // the read and OK is refused.
                if (Rank<0 || Rank>100)
                {
                    FlagStatement = false;
                    break;
                }
                ResolutionDefinition Resolution = new ResolutionDefinition(row.Cells["TargetName"].Value.ToString(),
                    row.Cells["Condition"].Value.ToString(),
                    Rank);
                Resolutions.Add(Resolution);
            }
            return FlagStatement;
        } 
        #endregion

        #region Override Function
        /// <summary>
        /// Override function to populate existing values to the window on the load event of the window
        /// </summary>
        /// <param name="e"></param>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            foreach (ResolutionDefinition Resolution in Resolutions)
            {
                // Values are passed in the designer column order TargetName, Condition, Rank.
                ResolutionDefinitionDataGridView.Rows.Add(Resolution.TargetName, Resolution.Condition, Resolution.Rank);
            }
        } 
        #endregion

        #region Event handler
        /// <summary>
        /// Click event of the OK button click.
        /// This event prepares a list of resolution definition on the basis of the selected targets and their ranking by user.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OKButton_Click(object sender, EventArgs e)
        {
            // The dialog closes with OK only when every row passed; any exception keeps it open.
            try
            {
                if (GetDefinitions())
                {
                    this.DialogResult = System.Windows.Forms.DialogResult.OK;
                    this.Close();
                }
            }
            catch (Exception)
            {
                
            }
        }
        /// <summary>
        /// Click event to cancel the from if the user clicks the 'Cancel' button
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void CancelFormButton_Click(object sender, EventArgs e)
        {
            try
            {
                this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                this.Close();
            }
            catch (Exception)
            {
                
            }
        }
        /// <summary>
        ///  function for the BeginEdit method of the datagrid corresponding to the data editing event (i.e. when any row is selected)
        /// This event checks the row that is selected for edit (its column index) and only columns that are editable (third column named Rank) is allowed to be edited
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ResolutionDefinitionDataGridView_CellBeginEdit(object sender, DataGridViewCellCancelEventArgs e)
        {
            // Indexes 0 and 1 are TargetName and Condition in the designer order, leaving only
            // Rank editable; reordering the columns changes which ones are locked.
            if (e.ColumnIndex == 0 || e.ColumnIndex == 1)
            {
                e.Cancel = true;
            }
        } 
        #endregion
    }
}
