/*
 * Provides a component that can be placed from the designer and holds the allowed database types
 * and a connection string. ShowDialog builds the connection form with this component as its
 * argument, shows it modally and returns its result.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ZALLETIA.LocatorHub.Framework.Connectivity
{
    using System.ComponentModel;

[ToolboxBitmap(typeof(DataConnectionDialog))]
    public class DataConnectionDialog : Component
    {
        public DataConnectionDialog()
        {
        }

        ConnectionOpenDatabaseTypes _AllowedDatabaseConnectionType;
        public ConnectionOpenDatabaseTypes AllowedDatabaseConnectionTypes
        {
            get { return _AllowedDatabaseConnectionType; }
            set { _AllowedDatabaseConnectionType = value; }
        }

        private string _ConnectionString;
        public string ConnectionString
        {
            get { return _ConnectionString; }
            set { _ConnectionString = value; }
        }
        /// <summary>
        /// The form is disposed in the finally block even when showing it throws. The exception
        /// still propagates, so Cancel is returned only when ShowDialog returns normally with that
        /// result.
        /// </summary>
        public DialogResult ShowDialog(IWin32Window ownerWin32)
        {
            frmDatabaseConnection frmCon = null;
            DialogResult retVal = System.Windows.Forms.DialogResult.Cancel;

            try
            {
                frmCon = new frmDatabaseConnection(this);
                retVal = frmCon.ShowDialog(ownerWin32);
            }
            finally
            {
                if ((frmCon != null))
                {
                    frmCon.Dispose();
                }
            }
            return retVal;
        }
        public DialogResult ShowDialog()
        {
            // This overload passes no owner window.
            return ShowDialog(null);
        }

        public event EventHandler HelpRequest;
        /// <summary>
        /// Raises HelpRequest only when a handler is attached. It is virtual, so a subclass can add
        /// behaviour before or after raising it.
        /// </summary>
        protected virtual void OnHelpRequest(EventArgs e)
        {
            if ((HelpRequest != null))
            {
                HelpRequest(this, e);
            }
        }
    }
}
