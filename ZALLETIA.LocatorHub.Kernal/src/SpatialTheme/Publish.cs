/*
 * Lets a user choose, through a modal dialog, whether data is published as a spatial theme and
 * which SDE connection file to use, and stores that choice as a string. PublishSettingsUIEditor
 * opens frmPublishSettings for the object being edited and seeds the form from the current
 * PublishSettings. It returns the form's settings only when OK was pressed. The form disables the
 * publish option when ThemePublishProvider.SupportsSpatialPublication reports no support for the
 * calling object's assembly. PublishSettingsTypeConverter turns a PublishSettings into one XML
 * element with SdeFilePath and PublishTheme attributes and parses that element back.
 */
using System;
using System.Windows.Forms;
using Microsoft.Win32;
using System.IO;
using System.Xml;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Drawing.Design;
using System.Security.Permissions;

namespace ZALLETIA.LocatorHub.Kernal.SpatialTheme
{
    // UI
    internal class frmPublishSettings : Form // don't change to public, use tye type converter to instantiate
    {
        // README 
        // A client of this class should :
        //      Set the default setting provided to the constructor AND;
        //      Display a link allowing the user to change the settings
        //      Call the ShowDialog() for this UI
        //      Check the return value of the ShowDialog() to find out whether to save the new settings;
        //      Test the values of this UI against the returned settings to get the ultimate new settings.

        private bool _SupportsSpatial;

        private IContainer components = null;
        private RadioButton radPublish;
        private RadioButton radDontPublish;
        /// <summary>
        /// Read-only, so the path is only filled by the browse button or by the CurrentSettings
        /// setter.
        /// </summary>
        private TextBox txtConnection;
        private Label label1;
        private Button butConnection;
        private Button butCancel;
        private Button butOK;
        private Label lblVisible;
        private OpenFileDialog cdOpen;
        
        /// <summary>
        /// inCallingObject is the instance whose assembly decides spatial support; null means no
        /// support. Any exception here is swallowed, leaving the form as InitializeComponent built
        /// it, with Do not Publish checked.
        /// </summary>
        public frmPublishSettings(object inCallingObject)
        {
            InitializeComponent();
            try
            {
                // by default, CANNOT publish
                
                if (inCallingObject != null)
                {
                    // Assigning the property rather than the field runs ConfigureUI at once.
                    SupportsSpatial = ThemePublishProvider.SupportsSpatialPublication(inCallingObject.GetType().Assembly);  
                }
                else
                {
                    SupportsSpatial = false;
                }

                radPublish.Checked = false;
                radDontPublish.Checked = true;
            
            }
            catch (Exception)
            {
                ;
            }
        }

        /// <summary>
        /// Every assignment reapplies the enabled and visible state of the controls through
        /// ConfigureUI.
        /// </summary>
        private bool SupportsSpatial
        {
            get
            {
                return _SupportsSpatial;
            }
            set
            {
                _SupportsSpatial = value;
                ConfigureUI();
            }
        }

        
        /// <summary>
        /// The getter builds a new object on each read. PublishTheme is the inverse of the Do not
        /// Publish button, and SdeFilePath is copied only when publishing, otherwise left null. The
        /// setter ignores null, keeping the form's defaults. Setting the radio buttons fires
        /// radSpatial_CheckedChanged, so the controls are reconfigured.
        /// </summary>
        public PublishSettings CurrentSettings
        {
            get
            {
                PublishSettings Settings = new PublishSettings();
                Settings.PublishTheme = !radDontPublish.Checked;
                if (Settings.PublishTheme)
                {
                    Settings.SdeFilePath = txtConnection.Text;
                }
                return Settings;
            }
            set
            {
                if (value != null)
                {
                    radDontPublish.Checked = !value.PublishTheme;
                    radPublish.Checked = value.PublishTheme;
                    txtConnection.Text = value.SdeFilePath;
                }
            }
        }

        /// <summary>
        /// The Do not Publish button always stays enabled. The path box and browse button need both
        /// spatial support and Publish selected, and the red No Spatial Support label shows exactly
        /// when support is missing.
        /// </summary>
        private void ConfigureUI()
        {
            try
            {
                radPublish.Enabled = SupportsSpatial;
                txtConnection.Enabled = !radDontPublish.Checked && SupportsSpatial;
                butConnection.Enabled = !radDontPublish.Checked && SupportsSpatial;
                lblVisible.Visible = !SupportsSpatial;
            }
            catch (Exception)
            {
                ;
            }
        }

        /// <summary>
        /// Both radio buttons share this handler, so one switch runs it twice: once for the button
        /// being cleared and once for the one being checked.
        /// </summary>
        private void radSpatial_CheckedChanged(object sender, EventArgs e)
        {
            try
            {
                ConfigureUI();
            }
            catch (Exception)
            {
                ;
            }
        }

        /// <summary>
        /// Each click builds a fresh dialog limited to existing files and starting on the .sde
        /// filter; a cancelled dialog leaves the current path unchanged.
        /// </summary>
        private void butConnection_Click(object sender, EventArgs e)
        {
            try
            {
                OpenFileDialog cdOpen = new OpenFileDialog();
                cdOpen.CheckFileExists = true;
                cdOpen.Filter = "GeoDatabases (*.sde)|*.sde|All files (*.*)|*.*";
                cdOpen.FilterIndex = 1;
                if (cdOpen.ShowDialog() == DialogResult.OK)
                {
                    txtConnection.Text = cdOpen.FileName;
                }
            }
            catch (Exception) 
            {
                ;
            }
        }

        /// <summary>
        /// Validation only applies when publishing. The path must be non-empty and point to an
        /// existing file, otherwise a message is shown and the dialog stays open. EditValue accepts
        /// the new settings only when DialogResult is OK, which is set here before closing.
        /// </summary>
        private void butOK_Click(object sender, EventArgs e)
        {
            try
            {
                if (!radDontPublish.Checked)
                {
                    if (string.IsNullOrEmpty(txtConnection.Text))
                    {
                        MessageBox.Show("Please provide a valid SDE File Path", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        return;
                    }

                    if (!File.Exists(txtConnection.Text))
                    {
                        MessageBox.Show("Please provide a valid SDE File Path", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        return;
                    }
                }

                DialogResult = DialogResult.OK;
                Close();
            }
            catch (Exception)
            {
                ;
            }
        }

        /// <summary>
        /// Returning Cancel makes EditValue hand back the original value.
        /// </summary>
        private void butCancel_Click(object sender, EventArgs e)
        {
            try
            {
                DialogResult = DialogResult.Cancel;
                Close();
            }
            catch (Exception)
            {
                ;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the controls with Do not Publish checked and the path box read-only. It wires
        /// both radio buttons to radSpatial_CheckedChanged and each button to its click handler.
        /// </summary>
        private void InitializeComponent()
        {
            this.radPublish = new RadioButton();
            this.radDontPublish = new RadioButton();
            this.txtConnection = new TextBox();
            this.label1 = new Label();
            this.butConnection = new Button();
            this.butCancel = new Button();
            this.butOK = new Button();
            this.lblVisible = new Label();
            this.cdOpen = new OpenFileDialog();
            this.SuspendLayout();
            // 
            // radPublish
            // 
            this.radPublish.AutoSize = true;
            this.radPublish.Location = new Point(21, 53);
            this.radPublish.Margin = new Padding(2);
            this.radPublish.Name = "radPublish";
            this.radPublish.Size = new Size(144, 17);
            this.radPublish.TabIndex = 1;
            this.radPublish.TabStop = true;
            this.radPublish.Text = "Publish as Spatial Theme";
            this.radPublish.UseVisualStyleBackColor = true;
            this.radPublish.CheckedChanged += new EventHandler(this.radSpatial_CheckedChanged);
            // 
            // radDontPublish
            // 
            this.radDontPublish.AutoSize = true;
            this.radDontPublish.Checked = true;
            this.radDontPublish.Location = new Point(21, 20);
            this.radDontPublish.Margin = new Padding(2);
            this.radDontPublish.Name = "radDontPublish";
            this.radDontPublish.Size = new Size(179, 17);
            this.radDontPublish.TabIndex = 0;
            this.radDontPublish.TabStop = true;
            this.radDontPublish.Text = "Do not Publish as Spatial Theme";
            this.radDontPublish.UseVisualStyleBackColor = true;
            this.radDontPublish.CheckedChanged += new EventHandler(this.radSpatial_CheckedChanged);
            // 
            // txtConnection
            // 
            this.txtConnection.BackColor = Color.White;
            this.txtConnection.Location = new Point(113, 82);
            this.txtConnection.Margin = new Padding(2);
            this.txtConnection.Name = "txtConnection";
            this.txtConnection.ReadOnly = true;
            this.txtConnection.Size = new Size(182, 20);
            this.txtConnection.TabIndex = 2;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new Point(40, 82);
            this.label1.Margin = new Padding(2, 0, 2, 0);
            this.label1.Name = "label1";
            this.label1.Size = new Size(61, 13);
            this.label1.TabIndex = 3;
            this.label1.Text = "Connection";
            // 
            // butConnection
            // 
            this.butConnection.Location = new Point(298, 82);
            this.butConnection.Margin = new Padding(2);
            this.butConnection.Name = "butConnection";
            this.butConnection.Size = new Size(24, 19);
            this.butConnection.TabIndex = 3;
            this.butConnection.Text = "...";
            this.butConnection.UseVisualStyleBackColor = true;
            this.butConnection.Click += new EventHandler(this.butConnection_Click);
            // 
            // butCancel
            // 
            this.butCancel.Location = new Point(266, 113);
            this.butCancel.Margin = new Padding(2);
            this.butCancel.Name = "butCancel";
            this.butCancel.Size = new Size(56, 19);
            this.butCancel.TabIndex = 5;
            this.butCancel.Text = "Cancel";
            this.butCancel.UseVisualStyleBackColor = true;
            this.butCancel.Click += new EventHandler(this.butCancel_Click);
            // 
            // butOK
            // 
            this.butOK.Location = new Point(202, 113);
            this.butOK.Margin = new Padding(2);
            this.butOK.Name = "butOK";
            this.butOK.Size = new Size(56, 19);
            this.butOK.TabIndex = 4;
            this.butOK.Text = "OK";
            this.butOK.UseVisualStyleBackColor = true;
            this.butOK.Click += new EventHandler(this.butOK_Click);
            // 
            // lblVisible
            // 
            this.lblVisible.AutoSize = true;
            this.lblVisible.ForeColor = Color.FromArgb(192, 0, 0);
            this.lblVisible.Location = new Point(40, 115);
            this.lblVisible.Margin = new Padding(2, 0, 2, 0);
            this.lblVisible.Name = "lblVisible";
            this.lblVisible.Size = new Size(96, 13);
            this.lblVisible.TabIndex = 10;
            this.lblVisible.Text = "No Spatial Support";
            // 
            // cdOpen
            // 
            this.cdOpen.FileName = "openFileDialog1";
            // 
            // frmPublishSettings
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(334, 143);
            this.Controls.Add(this.lblVisible);
            this.Controls.Add(this.butCancel);
            this.Controls.Add(this.butOK);
            this.Controls.Add(this.butConnection);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.txtConnection);
            this.Controls.Add(this.radDontPublish);
            this.Controls.Add(this.radPublish);
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.Margin = new Padding(2);
            this.Name = "frmPublishSettings";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Publish Spatial Theme";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
    // Internals
    public class PublishSettings
    {
        private string _SdeFilePath;
        private bool _PublishTheme;

        public string SdeFilePath
        {
            get
            {
                return _SdeFilePath;
            }
            set
            {
                _SdeFilePath = value;
            }
        }

        public bool PublishTheme
        {
            get
            {
                return _PublishTheme;
            }
            set
            {
                _PublishTheme = value;
            }
        }

        /// <summary>
        /// Shows only the publish flag; the SDE path is not included.
        /// </summary>
        public override string ToString()
        {
            if (! PublishTheme)
            {
                return "Not Published";
            }
            else
            {
                return "Published";
            }
        }
    }

    // UITypeEditors and TypeConverters
    public class PublishSettingsTypeConverter : TypeConverter
    {
        // Overrides the CanConvertFrom method of TypeConverter.
        // The ITypeDescriptorContext interface provides the context for the
        // conversion. Typically, this interface is used at design time to 
        // provide information about the design-time container.
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            // Only strings are accepted as a source; other types go to the base converter.
            if (sourceType == typeof(String))
            {
                return true;
            }
            return base.CanConvertFrom(context, sourceType);
        }
        // Overrides the CanConvertTo method of TypeConverter.
        public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
        {
            if (destinationType == typeof(String))
            {
                return true;
            }
            return base.CanConvertTo(context, destinationType);
        }
        // Overrides the ConvertFrom method of TypeConverter.
        public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
        {
            if (value is string)
            {
                return ConvertFromString((string)value);
            }
            return base.ConvertFrom(context, culture, value);
        }
        // Overrides the ConvertTo method of TypeConverter.
        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType)
        {
            // value is cast to PublishSettings, so any other object type throws
            // InvalidCastException.
            if (destinationType == typeof(String))
            {
                return ConvertIntoString((PublishSettings)value);
            }
            // The culture and value are passed on to the base conversion.
            return base.ConvertTo(context, culture, value, destinationType);
        }
        /// <summary>
        /// A null input gives an empty string. The writer emits no XML declaration, and it is
        /// flushed before the stream is rewound so XmlDocument reads the whole element. OuterXml
        /// then yields text such as &lt;PublishSettings SdeFilePath="a.sde" PublishTheme="True"
        /// /&gt;.
        /// </summary>
        private string ConvertIntoString(PublishSettings inDefinition)
        {
            string Retval = "";


            if (inDefinition == null)
                return Retval;

            XmlDocument Xd = new XmlDocument();

            using (MemoryStream sm = new MemoryStream())
            {
                using (XmlTextWriter twriter = new XmlTextWriter(sm, System.Text.Encoding.UTF8))
                {
                    twriter.WriteStartElement("PublishSettings");

                    twriter.WriteAttributeString("SdeFilePath", inDefinition.SdeFilePath);
                    twriter.WriteAttributeString("PublishTheme", inDefinition.PublishTheme.ToString());

                    twriter.WriteEndElement();
                    twriter.Flush();

                    sm.Seek(0, SeekOrigin.Begin);
                    Xd.Load(sm);

                    Retval = Xd.OuterXml;
                }
            }
            return Retval;
        }
        /// <summary>
        /// Empty input gives null, matching what ConvertIntoString produces for null. With
        /// XmlResolver set to null, external references in the text are not fetched. A missing
        /// SdeFilePath attribute becomes an empty string. A missing or non-boolean PublishTheme
        /// makes Convert.ToBoolean throw FormatException, and malformed XML makes LoadXml throw
        /// XmlException.
        /// </summary>
        private PublishSettings ConvertFromString(string inString)
        {
            if (string.IsNullOrEmpty(inString))
            {
                return null;
            }

            XmlDocument Xd = new XmlDocument();
            Xd.XmlResolver = null;
            PublishSettings Retval = new PublishSettings();

            Xd.LoadXml(inString);

            XmlNode UpperNode = Xd.DocumentElement;

            Retval.PublishTheme = Convert.ToBoolean(FetchAttributeValue(UpperNode, "PublishTheme"));
            Retval.SdeFilePath = FetchAttributeValue(UpperNode, "SdeFilePath");

            return Retval;
        }
        /// <summary>
        /// Returns an empty string for a null node or an absent attribute, so callers never receive
        /// null.
        /// </summary>
        private string FetchAttributeValue(XmlNode inNode, string inAttributeName)
        {
            if (inNode == null) return "";
            if (inNode.Attributes.GetNamedItem(inAttributeName) == null) return "";
            return inNode.Attributes.GetNamedItem(inAttributeName).InnerText;
        }
    }

    public class PublishSettingsUIEditor : System.Drawing.Design.UITypeEditor
    {
        /// <summary>
        /// Modal style makes a property grid show a button that opens the dialog through EditValue.
        /// Both overrides carry a full-trust demand under code access security.
        /// </summary>
        [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            return UITypeEditorEditStyle.Modal;
        }

        /// <summary>
        /// context.Instance, the object whose property is being edited, decides spatial support.
        /// The dialog is disposed on exit. OK returns a new PublishSettings, while Cancel or
        /// closing the window returns the original value reference unchanged.
        /// </summary>
        [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            using (frmPublishSettings MyForm = new frmPublishSettings(context.Instance))
            {
                if (value != null)
                {
                    MyForm.CurrentSettings = (PublishSettings)value;
                }
                else
                {
                    MyForm.CurrentSettings = null;
                }

                if (MyForm.ShowDialog() == DialogResult.OK)
                {
                    return MyForm.CurrentSettings;
                }
                else
                {
                    return value;
                }
            }
        }
    }
}
