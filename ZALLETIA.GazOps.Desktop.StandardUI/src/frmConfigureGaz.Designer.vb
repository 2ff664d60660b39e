Partial Friend Class frmConfigureGaz
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents imlTabs As System.Windows.Forms.ImageList
    Friend WithEvents grpGaz As System.Windows.Forms.GroupBox
    Friend WithEvents lblRestriction As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents grpAccount As System.Windows.Forms.GroupBox
    Friend WithEvents btLogin As System.Windows.Forms.Button
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents cboURL As System.Windows.Forms.ComboBox
    Friend WithEvents btCancel As System.Windows.Forms.Button
    Friend WithEvents tabMain As System.Windows.Forms.TabControl
    Friend WithEvents tabWeb As System.Windows.Forms.TabPage
    Friend WithEvents tabLocal As System.Windows.Forms.TabPage
    Friend WithEvents opfd As System.Windows.Forms.OpenFileDialog
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btOK As System.Windows.Forms.Button
    Friend WithEvents cboGaz As System.Windows.Forms.ComboBox
    Friend WithEvents btHelp As System.Windows.Forms.Button
    Friend WithEvents cboDrivers As System.Windows.Forms.ComboBox
    Friend WithEvents pgGrid As System.Windows.Forms.PropertyGrid
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmConfigureGaz))
        Me.tabMain = New System.Windows.Forms.TabControl
        Me.tabWeb = New System.Windows.Forms.TabPage
        Me.grpGaz = New System.Windows.Forms.GroupBox
        Me.lblRestriction = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.lblDescription = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.cboGaz = New System.Windows.Forms.ComboBox
        Me.grpAccount = New System.Windows.Forms.GroupBox
        Me.btLogin = New System.Windows.Forms.Button
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.txtUserName = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.cboURL = New System.Windows.Forms.ComboBox
        Me.tabLocal = New System.Windows.Forms.TabPage
        Me.pgGrid = New System.Windows.Forms.PropertyGrid
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.cboDrivers = New System.Windows.Forms.ComboBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.imlTabs = New System.Windows.Forms.ImageList(Me.components)
        Me.btOK = New System.Windows.Forms.Button
        Me.btCancel = New System.Windows.Forms.Button
        Me.opfd = New System.Windows.Forms.OpenFileDialog
        Me.btHelp = New System.Windows.Forms.Button
        Me.tabMain.SuspendLayout()
        Me.tabWeb.SuspendLayout()
        Me.grpGaz.SuspendLayout()
        Me.grpAccount.SuspendLayout()
        Me.tabLocal.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabMain
        '
        Me.tabMain.Controls.Add(Me.tabWeb)
        Me.tabMain.Controls.Add(Me.tabLocal)
        Me.tabMain.ImageList = Me.imlTabs
        Me.tabMain.Location = New System.Drawing.Point(8, 8)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(392, 344)
        Me.tabMain.TabIndex = 0
        '
        'tabWeb
        '
        Me.tabWeb.Controls.Add(Me.grpGaz)
        Me.tabWeb.Controls.Add(Me.grpAccount)
        Me.tabWeb.ImageIndex = 0
        Me.tabWeb.Location = New System.Drawing.Point(4, 23)
        Me.tabWeb.Name = "tabWeb"
        Me.tabWeb.Size = New System.Drawing.Size(384, 317)
        Me.tabWeb.TabIndex = 0
        Me.tabWeb.Text = "Web"
        '
        'grpGaz
        '
        Me.grpGaz.Controls.Add(Me.lblRestriction)
        Me.grpGaz.Controls.Add(Me.Label8)
        Me.grpGaz.Controls.Add(Me.lblDescription)
        Me.grpGaz.Controls.Add(Me.Label5)
        Me.grpGaz.Controls.Add(Me.Label4)
        Me.grpGaz.Controls.Add(Me.cboGaz)
        Me.grpGaz.Location = New System.Drawing.Point(8, 136)
        Me.grpGaz.Name = "grpGaz"
        Me.grpGaz.Size = New System.Drawing.Size(364, 168)
        Me.grpGaz.TabIndex = 8
        Me.grpGaz.TabStop = False
        Me.grpGaz.Text = "Gazetteer Settings"
        '
        'lblRestriction
        '
        Me.lblRestriction.BackColor = System.Drawing.Color.White
        Me.lblRestriction.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblRestriction.Location = New System.Drawing.Point(88, 124)
        Me.lblRestriction.Name = "lblRestriction"
        Me.lblRestriction.Size = New System.Drawing.Size(260, 36)
        Me.lblRestriction.TabIndex = 14
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(16, 124)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(68, 12)
        Me.Label8.TabIndex = 13
        Me.Label8.Text = "Restrictions:"
        '
        'lblDescription
        '
        Me.lblDescription.BackColor = System.Drawing.Color.White
        Me.lblDescription.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblDescription.Location = New System.Drawing.Point(88, 64)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(260, 48)
        Me.lblDescription.TabIndex = 12
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 64)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(68, 12)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Description:"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 32)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(56, 16)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Gazetteer:"
        '
        'cboGaz
        '
        Me.cboGaz.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboGaz.Location = New System.Drawing.Point(88, 28)
        Me.cboGaz.Name = "cboGaz"
        Me.cboGaz.Size = New System.Drawing.Size(260, 21)
        Me.cboGaz.TabIndex = 9
        '
        'grpAccount
        '
        Me.grpAccount.Controls.Add(Me.btLogin)
        Me.grpAccount.Controls.Add(Me.txtPassword)
        Me.grpAccount.Controls.Add(Me.txtUserName)
        Me.grpAccount.Controls.Add(Me.Label3)
        Me.grpAccount.Controls.Add(Me.Label2)
        Me.grpAccount.Controls.Add(Me.Label1)
        Me.grpAccount.Controls.Add(Me.cboURL)
        Me.grpAccount.Location = New System.Drawing.Point(8, 12)
        Me.grpAccount.Name = "grpAccount"
        Me.grpAccount.Size = New System.Drawing.Size(364, 112)
        Me.grpAccount.TabIndex = 7
        Me.grpAccount.TabStop = False
        Me.grpAccount.Text = "Account Information"
        '
        'btLogin
        '
        Me.btLogin.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btLogin.Location = New System.Drawing.Point(284, 76)
        Me.btLogin.Name = "btLogin"
        Me.btLogin.Size = New System.Drawing.Size(70, 23)
        Me.btLogin.TabIndex = 13
        Me.btLogin.Text = "&Login"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(80, 76)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(192, 20)
        Me.txtPassword.TabIndex = 12
        Me.txtPassword.Text = ""
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(80, 48)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(192, 20)
        Me.txtUserName.TabIndex = 11
        Me.txtUserName.Text = ""
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 80)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(64, 16)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Password:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 52)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 16)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "User Name:"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 16)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "URL:"
        '
        'cboURL
        '
        Me.cboURL.Location = New System.Drawing.Point(80, 20)
        Me.cboURL.Name = "cboURL"
        Me.cboURL.Size = New System.Drawing.Size(268, 21)
        Me.cboURL.TabIndex = 7
        '
        'tabLocal
        '
        Me.tabLocal.Controls.Add(Me.pgGrid)
        Me.tabLocal.Controls.Add(Me.GroupBox1)
        Me.tabLocal.ImageIndex = 1
        Me.tabLocal.Location = New System.Drawing.Point(4, 23)
        Me.tabLocal.Name = "tabLocal"
        Me.tabLocal.Size = New System.Drawing.Size(384, 317)
        Me.tabLocal.TabIndex = 1
        Me.tabLocal.Text = "Local"
        '
        'pgGrid
        '
        Me.pgGrid.CommandsVisibleIfAvailable = True
        Me.pgGrid.HelpVisible = False
        Me.pgGrid.LargeButtons = False
        Me.pgGrid.LineColor = System.Drawing.SystemColors.ScrollBar
        Me.pgGrid.Location = New System.Drawing.Point(8, 96)
        Me.pgGrid.Name = "pgGrid"
        Me.pgGrid.Size = New System.Drawing.Size(364, 212)
        Me.pgGrid.TabIndex = 5
        Me.pgGrid.Text = "PropertyGrid"
        Me.pgGrid.ToolbarVisible = False
        Me.pgGrid.ViewBackColor = System.Drawing.SystemColors.Window
        Me.pgGrid.ViewForeColor = System.Drawing.SystemColors.WindowText
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cboDrivers)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(364, 76)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Gazetteer Driver"
        '
        'cboDrivers
        '
        Me.cboDrivers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDrivers.Location = New System.Drawing.Point(60, 32)
        Me.cboDrivers.Name = "cboDrivers"
        Me.cboDrivers.Size = New System.Drawing.Size(284, 21)
        Me.cboDrivers.Sorted = True
        Me.cboDrivers.TabIndex = 1
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(12, 36)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(40, 16)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Name:"
        '
        'imlTabs
        '
        Me.imlTabs.ImageSize = New System.Drawing.Size(16, 16)
        Me.imlTabs.ImageStream = CType(resources.GetObject("imlTabs.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlTabs.TransparentColor = System.Drawing.Color.FromArgb(CType(212, Byte), CType(208, Byte), CType(200, Byte))
        '
        'btOK
        '
        Me.btOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btOK.Location = New System.Drawing.Point(252, 360)
        Me.btOK.Name = "btOK"
        Me.btOK.Size = New System.Drawing.Size(70, 23)
        Me.btOK.TabIndex = 2
        Me.btOK.Text = "&OK"
        '
        'btCancel
        '
        Me.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btCancel.Location = New System.Drawing.Point(328, 360)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.Size = New System.Drawing.Size(70, 23)
        Me.btCancel.TabIndex = 3
        Me.btCancel.Text = "&Cancel"
        '
        'opfd
        '
        Me.opfd.Filter = "Gazetteer Driver files|*.gzd"
        '
        'btHelp
        '
        Me.btHelp.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btHelp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btHelp.Location = New System.Drawing.Point(8, 360)
        Me.btHelp.Name = "btHelp"
        Me.btHelp.Size = New System.Drawing.Size(70, 23)
        Me.btHelp.TabIndex = 16
        Me.btHelp.Text = "&Help"
        '
        'frmConfigureGaz
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(408, 390)
        Me.Controls.Add(Me.btHelp)
        Me.Controls.Add(Me.btCancel)
        Me.Controls.Add(Me.btOK)
        Me.Controls.Add(Me.tabMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfigureGaz"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Gazetteer Properties"
        Me.tabMain.ResumeLayout(False)
        Me.tabWeb.ResumeLayout(False)
        Me.grpGaz.ResumeLayout(False)
        Me.grpAccount.ResumeLayout(False)
        Me.tabLocal.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
