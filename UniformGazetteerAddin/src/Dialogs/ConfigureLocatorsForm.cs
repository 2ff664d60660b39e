/*
 * Edits copies of the configured locators, so Cancel leaves the configuration untouched, and Apply
 * hands back the edited list. The list box is always rebuilt from _Locators, so its indexes match
 * the list one to one. _Showing is raised while the code itself writes to controls, so the change
 * handlers don't copy half-filled values into a locator.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using UniformGazetteerAddin.Properties;

namespace UniformGazetteerAddin.Dialogs
{
    /// <summary>
    /// Edits a copy of the locator list and the zoom scale; Apply hands them back.
    /// </summary>
    internal partial class ConfigureLocatorsForm : Form
    {
        /// <summary>
        /// Order must match the checked list items, since handlers index this array by item index.
        /// </summary>
        private static readonly string[] TARGETS = { "address", "placename", "postcode", "street" };

        private List<OnlineLocator> _Locators = new List<OnlineLocator>();
        private bool _Showing;

        public ConfigureLocatorsForm(UniformGazConfiguration config)
        {
            InitializeComponent();
            btnUp.Image = Resources.Up_16_n_p;
            btnDown.Image = Resources.Down_16_n_p;
            chkTargets.Items.AddRange(TARGETS);
            foreach (OnlineLocator locator in config.Locators)
            {
                // Targets is filled with AddRange rather than assigned.
                OnlineLocator copy = new OnlineLocator { Name = locator.Name, Description = locator.Description, GazId = locator.GazId, Url = locator.Url, Username = locator.Username, Password = locator.Password };
                copy.Targets.AddRange(locator.Targets);
                _Locators.Add(copy);
            }
            // Clamped into 1..100000000 because setting NumericUpDown.Value outside
            // Minimum..Maximum throws; a stored scale of 0 shows as 1.
            numZoomScale.Value = Math.Max(numZoomScale.Minimum, Math.Min(numZoomScale.Maximum, config.ZoomScale));
            FillList(0);
        }

        /// <summary>
        /// Puts the edited locators and zoom scale into the configuration.
        /// </summary>
        public void Apply(UniformGazConfiguration config)
        {
            // The form's own list is handed over, not a copy.
            config.Locators = _Locators;
            // Value lies within 1..100000000, so the cast fits in int.
            config.ZoomScale = (int)numZoomScale.Value;
        }

        private OnlineLocator Selected
        {
            get { return lstLocators.SelectedIndex == -1 ? null : _Locators[lstLocators.SelectedIndex]; }
        }

        private void FillList(int select)
        {
            lstLocators.Items.Clear();
            foreach (OnlineLocator locator in _Locators)
            {
                lstLocators.Items.Add(locator.Name);
            }
            // Clamps to the last item. Removing item 2 of 3 calls FillList(2), which selects 1,
            // and an empty list gives -1. The explicit ShowSelected call covers the case where the
            // index did not change and no event fired.
            lstLocators.SelectedIndex = Math.Min(select, _Locators.Count - 1);
            ShowSelected();
        }

        private void ShowSelected()
        {
            _Showing = true;
            OnlineLocator locator = Selected;
            grpLocator.Enabled = locator != null;
            txtName.Text = locator == null ? "" : locator.Name;
            txtDescription.Text = locator == null ? "" : locator.Description;
            txtUrl.Text = locator == null ? "" : locator.Url;
            txtGazId.Text = locator == null ? "" : locator.GazId;
            txtUsername.Text = locator == null ? "" : locator.Username;
            txtPassword.Text = locator == null ? "" : locator.Password;
            for (int i = 0; i < TARGETS.Length; i++)
            {
                // Every box is unchecked when nothing is selected.
                chkTargets.SetItemChecked(i, locator != null && locator.Targets.Contains(TARGETS[i]));
            }
            _Showing = false;
        }

        /// <summary>
        /// Any text box change copies all six fields, so one handler serves them all.
        /// </summary>
        private void Field_Changed(object sender, EventArgs e)
        {
            OnlineLocator locator = Selected;
            if (_Showing || locator == null)
            {
                return;
            }
            locator.Name = txtName.Text;
            locator.Description = txtDescription.Text;
            locator.Url = txtUrl.Text;
            locator.GazId = txtGazId.Text;
            locator.Username = txtUsername.Text;
            locator.Password = txtPassword.Text;
            // Replacing the item text can raise list box events, and the guard keeps them from
            // rewriting the text boxes mid-edit.
            _Showing = true;
            lstLocators.Items[lstLocators.SelectedIndex] = locator.Name;
            _Showing = false;
        }

        private void chkTargets_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            OnlineLocator locator = Selected;
            if (_Showing || locator == null)
            {
                return;
            }
            // Removing first keeps each target at most once. ItemCheck fires before the state
            // changes, so NewValue is used.
            locator.Targets.Remove(TARGETS[e.Index]);
            if (e.NewValue == CheckState.Checked)
            {
                locator.Targets.Add(TARGETS[e.Index]);
            }
        }

        private void lstLocators_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!_Showing)
            {
                ShowSelected();
            }
        }

        /// <summary>
        /// Refuses a name already used by another locator, since the locator combo keys them by name.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // FindIndex returns the first match, so any later repeat differs from i. For names A,
            // B, A, index 2 finds 0. Names are compared with ==, which is case-sensitive.
            for (int i = 0; i < _Locators.Count; i++)
            {
                if (_Locators.FindIndex(l => l.Name == _Locators[i].Name) != i)
                {
                    MessageBox.Show(this, "Cannot have duplicate locator names", "Configure Locators", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
            }
            // Setting DialogResult closes the modal form, so an early return keeps it open.
            DialogResult = DialogResult.OK;
        }

        private void btnAdd_Click(object sender, EventArgs e)
        {
            // The default name can clash with an existing one, and the OK check catches that.
            _Locators.Add(new OnlineLocator { Name = "Locator " + (_Locators.Count + 1), Description = "", GazId = "", Url = "", Username = "", Password = "" });
            FillList(_Locators.Count - 1);
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            int index = lstLocators.SelectedIndex;
            if (index != -1)
            {
                _Locators.RemoveAt(index);
                // Keeping the same index selects the next locator, or the new last one.
                FillList(index);
            }
        }

        private void btnUp_Click(object sender, EventArgs e)
        {
            Move(-1);
        }

        private void btnDown_Click(object sender, EventArgs e)
        {
            Move(1);
        }

        private void Move(int step)
        {
            int index = lstLocators.SelectedIndex;
            // Does nothing with no selection or at either end.
            if (index == -1 || index + step < 0 || index + step >= _Locators.Count)
            {
                return;
            }
            OnlineLocator locator = _Locators[index];
            _Locators.RemoveAt(index);
            _Locators.Insert(index + step, locator);
            FillList(index + step);
        }
    }
}
