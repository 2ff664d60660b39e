using System;
using System.Windows.Forms;
using UniformGazetteerAddin.Properties;

namespace UniformGazetteerAddin.Dialogs
{
    /// <summary>
    /// Shows an error to the user, with its details below the message.
    /// </summary>
    public partial class ErrorForm : Form
    {
        public ErrorForm(Exception ex)
        {
            InitializeComponent();
            picError.Image = Resources.Error_2_48;
            lblMessage.Text = ex.Message;
            txtDetails.Text = ex.ToString();
        }
    }
}
