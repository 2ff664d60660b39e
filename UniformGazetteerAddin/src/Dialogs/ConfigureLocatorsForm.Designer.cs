namespace UniformGazetteerAddin.Dialogs
{
    partial class ConfigureLocatorsForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.lstLocators = new System.Windows.Forms.ListBox();
            this.btnAdd = new System.Windows.Forms.Button();
            this.btnRemove = new System.Windows.Forms.Button();
            this.btnUp = new System.Windows.Forms.Button();
            this.btnDown = new System.Windows.Forms.Button();
            this.grpLocator = new System.Windows.Forms.GroupBox();
            this.lblName = new System.Windows.Forms.Label();
            this.txtName = new System.Windows.Forms.TextBox();
            this.lblDescription = new System.Windows.Forms.Label();
            this.txtDescription = new System.Windows.Forms.TextBox();
            this.lblUrl = new System.Windows.Forms.Label();
            this.txtUrl = new System.Windows.Forms.TextBox();
            this.lblGazId = new System.Windows.Forms.Label();
            this.txtGazId = new System.Windows.Forms.TextBox();
            this.lblUsername = new System.Windows.Forms.Label();
            this.txtUsername = new System.Windows.Forms.TextBox();
            this.lblPassword = new System.Windows.Forms.Label();
            this.txtPassword = new System.Windows.Forms.TextBox();
            this.lblTargets = new System.Windows.Forms.Label();
            this.chkTargets = new System.Windows.Forms.CheckedListBox();
            this.lblZoomScale = new System.Windows.Forms.Label();
            this.numZoomScale = new System.Windows.Forms.NumericUpDown();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.grpLocator.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numZoomScale)).BeginInit();
            this.SuspendLayout();
            // 
            // lstLocators
            // 
            this.lstLocators.Location = new System.Drawing.Point(12, 12);
            this.lstLocators.Name = "lstLocators";
            this.lstLocators.Size = new System.Drawing.Size(200, 199);
            this.lstLocators.TabIndex = 0;
            this.lstLocators.SelectedIndexChanged += new System.EventHandler(this.lstLocators_SelectedIndexChanged);
            // 
            // btnAdd
            // 
            this.btnAdd.Location = new System.Drawing.Point(12, 217);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new System.Drawing.Size(56, 23);
            this.btnAdd.TabIndex = 1;
            this.btnAdd.Text = "Add";
            this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            // 
            // btnRemove
            // 
            this.btnRemove.Location = new System.Drawing.Point(72, 217);
            this.btnRemove.Name = "btnRemove";
            this.btnRemove.Size = new System.Drawing.Size(60, 23);
            this.btnRemove.TabIndex = 2;
            this.btnRemove.Text = "Remove";
            this.btnRemove.Click += new System.EventHandler(this.btnRemove_Click);
            // 
            // btnUp
            // 
            this.btnUp.Location = new System.Drawing.Point(136, 217);
            this.btnUp.Name = "btnUp";
            this.btnUp.Size = new System.Drawing.Size(32, 23);
            this.btnUp.TabIndex = 3;
            this.btnUp.Text = "Up";
            this.btnUp.Click += new System.EventHandler(this.btnUp_Click);
            // 
            // btnDown
            // 
            this.btnDown.Location = new System.Drawing.Point(172, 217);
            this.btnDown.Name = "btnDown";
            this.btnDown.Size = new System.Drawing.Size(40, 23);
            this.btnDown.TabIndex = 4;
            this.btnDown.Text = "Down";
            this.btnDown.Click += new System.EventHandler(this.btnDown_Click);
            // 
            // grpLocator
            // 
            this.grpLocator.Location = new System.Drawing.Point(224, 12);
            this.grpLocator.Name = "grpLocator";
            this.grpLocator.Size = new System.Drawing.Size(360, 250);
            this.grpLocator.TabIndex = 5;
            this.grpLocator.Text = "Locator";
            // 
            // lblName
            // 
            this.lblName.Location = new System.Drawing.Point(8, 23);
            this.lblName.AutoSize = true;
            this.lblName.Name = "lblName";
            this.lblName.Size = new System.Drawing.Size(90, 13);
            this.lblName.Text = "Name";
            // 
            // txtName
            // 
            this.txtName.Location = new System.Drawing.Point(104, 20);
            this.txtName.Name = "txtName";
            this.txtName.Size = new System.Drawing.Size(246, 20);
            this.txtName.TabIndex = 0;
            this.txtName.TextChanged += new System.EventHandler(this.Field_Changed);
            // 
            // lblDescription
            // 
            this.lblDescription.Location = new System.Drawing.Point(8, 49);
            this.lblDescription.AutoSize = true;
            this.lblDescription.Name = "lblDescription";
            this.lblDescription.Size = new System.Drawing.Size(90, 13);
            this.lblDescription.Text = "Description";
            // 
            // txtDescription
            // 
            this.txtDescription.Location = new System.Drawing.Point(104, 46);
            this.txtDescription.Name = "txtDescription";
            this.txtDescription.Size = new System.Drawing.Size(246, 20);
            this.txtDescription.TabIndex = 1;
            this.txtDescription.TextChanged += new System.EventHandler(this.Field_Changed);
            // 
            // lblUrl
            // 
            this.lblUrl.Location = new System.Drawing.Point(8, 75);
            this.lblUrl.AutoSize = true;
            this.lblUrl.Name = "lblUrl";
            this.lblUrl.Size = new System.Drawing.Size(90, 13);
            this.lblUrl.Text = "URL";
            // 
            // txtUrl
            // 
            this.txtUrl.Location = new System.Drawing.Point(104, 72);
            this.txtUrl.Name = "txtUrl";
            this.txtUrl.Size = new System.Drawing.Size(246, 20);
            this.txtUrl.TabIndex = 2;
            this.txtUrl.TextChanged += new System.EventHandler(this.Field_Changed);
            // 
            // lblGazId
            // 
            this.lblGazId.Location = new System.Drawing.Point(8, 101);
            this.lblGazId.AutoSize = true;
            this.lblGazId.Name = "lblGazId";
            this.lblGazId.Size = new System.Drawing.Size(90, 13);
            this.lblGazId.Text = "Gazetteer id";
            // 
            // txtGazId
            // 
            this.txtGazId.Location = new System.Drawing.Point(104, 98);
            this.txtGazId.Name = "txtGazId";
            this.txtGazId.Size = new System.Drawing.Size(246, 20);
            this.txtGazId.TabIndex = 3;
            this.txtGazId.TextChanged += new System.EventHandler(this.Field_Changed);
            // 
            // lblUsername
            // 
            this.lblUsername.Location = new System.Drawing.Point(8, 127);
            this.lblUsername.AutoSize = true;
            this.lblUsername.Name = "lblUsername";
            this.lblUsername.Size = new System.Drawing.Size(90, 13);
            this.lblUsername.Text = "User name";
            // 
            // txtUsername
            // 
            this.txtUsername.Location = new System.Drawing.Point(104, 124);
            this.txtUsername.Name = "txtUsername";
            this.txtUsername.Size = new System.Drawing.Size(246, 20);
            this.txtUsername.TabIndex = 4;
            this.txtUsername.TextChanged += new System.EventHandler(this.Field_Changed);
            // 
            // lblPassword
            // 
            this.lblPassword.Location = new System.Drawing.Point(8, 153);
            this.lblPassword.AutoSize = true;
            this.lblPassword.Name = "lblPassword";
            this.lblPassword.Size = new System.Drawing.Size(90, 13);
            this.lblPassword.Text = "Password";
            // 
            // txtPassword
            // 
            this.txtPassword.Location = new System.Drawing.Point(104, 150);
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.Size = new System.Drawing.Size(246, 20);
            this.txtPassword.TabIndex = 5;
            this.txtPassword.PasswordChar = '*';
            this.txtPassword.TextChanged += new System.EventHandler(this.Field_Changed);
            // 
            // lblTargets
            // 
            this.lblTargets.Location = new System.Drawing.Point(8, 179);
            this.lblTargets.AutoSize = true;
            this.lblTargets.Name = "lblTargets";
            this.lblTargets.Size = new System.Drawing.Size(90, 13);
            this.lblTargets.Text = "Targets";
            // 
            // chkTargets
            // 
            this.chkTargets.Location = new System.Drawing.Point(104, 176);
            this.chkTargets.Name = "chkTargets";
            this.chkTargets.Size = new System.Drawing.Size(246, 64);
            this.chkTargets.TabIndex = 6;
            this.chkTargets.CheckOnClick = true;
            this.chkTargets.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.chkTargets_ItemCheck);
            // 
            // lblZoomScale
            // 
            this.lblZoomScale.Location = new System.Drawing.Point(12, 253);
            this.lblZoomScale.AutoSize = true;
            this.lblZoomScale.Name = "lblZoomScale";
            this.lblZoomScale.Size = new System.Drawing.Size(90, 13);
            this.lblZoomScale.Text = "Zoom scale 1:";
            // 
            // numZoomScale
            // 
            this.numZoomScale.Location = new System.Drawing.Point(104, 250);
            this.numZoomScale.Name = "numZoomScale";
            this.numZoomScale.Size = new System.Drawing.Size(120, 20);
            this.numZoomScale.TabIndex = 6;
            this.numZoomScale.Minimum = new decimal(1);
            this.numZoomScale.Maximum = new decimal(100000000);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(428, 290);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 7;
            this.btnOK.Text = "OK";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(509, 290);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 8;
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Text = "Cancel";
            this.grpLocator.Controls.Add(this.lblName);
            this.grpLocator.Controls.Add(this.txtName);
            this.grpLocator.Controls.Add(this.lblDescription);
            this.grpLocator.Controls.Add(this.txtDescription);
            this.grpLocator.Controls.Add(this.lblUrl);
            this.grpLocator.Controls.Add(this.txtUrl);
            this.grpLocator.Controls.Add(this.lblGazId);
            this.grpLocator.Controls.Add(this.txtGazId);
            this.grpLocator.Controls.Add(this.lblUsername);
            this.grpLocator.Controls.Add(this.txtUsername);
            this.grpLocator.Controls.Add(this.lblPassword);
            this.grpLocator.Controls.Add(this.txtPassword);
            this.grpLocator.Controls.Add(this.lblTargets);
            this.grpLocator.Controls.Add(this.chkTargets);
            // 
            // ConfigureLocatorsForm
            // 
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(596, 325);
            this.Controls.Add(this.lstLocators);
            this.Controls.Add(this.btnAdd);
            this.Controls.Add(this.btnRemove);
            this.Controls.Add(this.btnUp);
            this.Controls.Add(this.btnDown);
            this.Controls.Add(this.grpLocator);
            this.Controls.Add(this.lblZoomScale);
            this.Controls.Add(this.numZoomScale);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ConfigureLocatorsForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Configure Locators";
            this.grpLocator.ResumeLayout(false);
            this.grpLocator.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numZoomScale)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.ListBox lstLocators;
        private System.Windows.Forms.Button btnAdd;
        private System.Windows.Forms.Button btnRemove;
        private System.Windows.Forms.Button btnUp;
        private System.Windows.Forms.Button btnDown;
        private System.Windows.Forms.GroupBox grpLocator;
        private System.Windows.Forms.Label lblName;
        private System.Windows.Forms.TextBox txtName;
        private System.Windows.Forms.Label lblDescription;
        private System.Windows.Forms.TextBox txtDescription;
        private System.Windows.Forms.Label lblUrl;
        private System.Windows.Forms.TextBox txtUrl;
        private System.Windows.Forms.Label lblGazId;
        private System.Windows.Forms.TextBox txtGazId;
        private System.Windows.Forms.Label lblUsername;
        private System.Windows.Forms.TextBox txtUsername;
        private System.Windows.Forms.Label lblPassword;
        private System.Windows.Forms.TextBox txtPassword;
        private System.Windows.Forms.Label lblTargets;
        private System.Windows.Forms.CheckedListBox chkTargets;
        private System.Windows.Forms.Label lblZoomScale;
        private System.Windows.Forms.NumericUpDown numZoomScale;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;
    }
}
