/*
 * Drives the connection dialog through its real modal loop: a WinForms timer, which ticks on the
 * UI thread while ShowDialog runs, finds the open dialog by its form name and acts on its controls
 * by name. One test picks a SQLite file and clicks OK, then checks the connection string opens a
 * SQLite connection. The other enters a blank path, expects a second form with the caption
 * "Connection Failed", and leaves with Cancel, expecting a null connection string. A 20-second
 * limit closes every open form so a failed step cannot block the test run.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using ZALLETIA.LocatorHub.Framework.Connectivity;

namespace ZALLETIA.Tests.Connectivity
{
    public class DataConnectionDialogTests
    {
        // Shows the dialog and, once it is up, lets the user act on it; a timer closes whatever is
        // still open after 20 seconds so the test cannot hang.
        static DialogResult Show(DataConnectionDialog dialog, Action<Form> user)
        {
            // Polls every 200 ms, because the dialog only exists once ShowDialog has started its
            // message loop.
            var timer = new Timer { Interval = 200 };
            var started = DateTime.Now;
            // Ensures the user callback runs only once, even though the timer keeps ticking
            // afterwards.
            bool acted = false;
            timer.Tick += (s, e) =>
            {
                var form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Name == "frmDatabaseConnection");
                // The timer is stopped while the callback runs so its ticks, including the
                // 20-second close, cannot fire inside a modal loop the callback opens; it restarts
                // afterwards.
                if (form != null && !acted) { acted = true; timer.Stop(); user(form); timer.Start(); }
                if (DateTime.Now - started > TimeSpan.FromSeconds(20))
                    foreach (var f in Application.OpenForms.Cast<Form>().ToArray()) f.Close();
            };
            timer.Start();
            // Blocks until the dialog closes; the timer is disposed either way so it cannot tick
            // into a later test.
            try { return dialog.ShowDialog(); }
            finally { timer.Dispose(); }
        }

        static void PickSqliteFile(Form form, string file)
        {
            // Find with true searches nested containers; indexing [0] throws if no control has
            // that name.
            var tabs = (TabControl)form.Controls.Find("tabDatabase", true)[0];
            tabs.SelectedTab = tabs.TabPages["tabSqlLite"];
            form.Controls.Find("txtSqlLitePath", true)[0].Text = file;
        }

        static Control Button(Form form, string name)
        {
            return form.Controls.Find(name, true)[0];
        }

        [Fact]
        public void UserPicksSqliteFileTestsItAndGetsTheConnectionStringBack()
        {
            // GetTempFileName creates an empty file, so the path exists when the dialog is asked
            // to accept it.
            string path = Path.GetTempFileName();
            var dialog = new DataConnectionDialog { AllowedDatabaseConnectionTypes = ConnectionOpenDatabaseTypes.SqlLite };

            var result = Show(dialog, form => { PickSqliteFile(form, path); ((Button)Button(form, "butOK")).PerformClick(); });

            Assert.Equal(DialogResult.OK, result);
            // Only the start is checked: the string must begin with the prefix and path followed
            // by a semicolon, and may carry more settings after it.
            Assert.StartsWith("SQLLITE: data source=" + path + ";", dialog.ConnectionString);
            using (var conn = DataConnection.OpenDatabaseConnection(dialog.ConnectionString))
                Assert.Equal(ConnectionType.SqlLite, conn.TypeOfConnection);
        }

        [Fact]
        public void EmptyFileNameIsRefusedAndTheDialogStaysOpen()
        {
            var dialog = new DataConnectionDialog { AllowedDatabaseConnectionTypes = ConnectionOpenDatabaseTypes.SqlLite };
            bool stayedOpen = false;
            string message = null;

            var result = Show(dialog, form =>
            {
                PickSqliteFile(form, "  ");
                // Must be started before the OK click below, because that click blocks while the
                // dialog shows its second form, and only a timer can close that form.
                var box = new Timer { Interval = 300 };
                box.Tick += (s, e) =>
                {
                    // Whatever open form is not the dialog is taken as the one the OK click
                    // raised.
                    var shown = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != form);
                    if (shown == null) return;
                    // Disposed at once so later ticks do not close other forms.
                    box.Dispose();
                    message = shown.Text;
                    shown.Close();
                };
                box.Start();
                ((Button)Button(form, "butOK")).PerformClick();
                // Read after the OK click returns, that is after the second form has been closed,
                // to show the dialog is still up.
                stayedOpen = form.Visible;
                ((Button)Button(form, "butCancel")).PerformClick();
            });

            Assert.Equal("Connection Failed", message);
            Assert.True(stayedOpen);
            Assert.Equal(DialogResult.Cancel, result);
            // Cancelling leaves ConnectionString null even though a path was typed.
            Assert.Null(dialog.ConnectionString);
        }
    }
}
