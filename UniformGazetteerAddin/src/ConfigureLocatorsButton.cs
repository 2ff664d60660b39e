/*
 * Opens the locator dialog on the current configuration and, only on OK, copies the edits back,
 * saves them and refreshes both combos. Any exception from the dialog, the save or the refresh is
 * shown through ShowError.
 */
using ESRI.ArcGIS.Desktop.AddIns;
using System;
using System.Windows.Forms;
using UniformGazetteerAddin.Dialogs;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// Opens the locator configuration; saves it and refreshes the locator and target combos.
    /// </summary>
    public class ConfigureLocatorsButton : ESRI.ArcGIS.Desktop.AddIns.Button
    {
        protected override void OnClick()
        {
            try
            {
                ConfigureLocatorsForm form = new ConfigureLocatorsForm(UniformGazConfiguration.Current);
                if (form.ShowDialog() == DialogResult.OK)
                {
                    form.Apply(UniformGazConfiguration.Current);
                    UniformGazConfiguration.Current.Save();
                    LocatorCombo.Current.Populate();
                    // Runs after the locator combo is repopulated, so the selected index refers to
                    // the refreshed list.
                    TargetSelect.Current.Populate(LocatorCombo.Current.SelectedIndex);
                }
            }
            catch (Exception e)
            {
                UniformGazExtension.ShowError(e);
            }
        }
    }
}
