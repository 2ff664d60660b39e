Partial Class frmFindStreetOrPlace
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then

            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents butFind As System.Windows.Forms.Button
    Friend WithEvents txtSearchString As System.Windows.Forms.TextBox
    Friend WithEvents chkFuzzy As System.Windows.Forms.CheckBox
    Friend WithEvents butCancel As System.Windows.Forms.Button
    Friend WithEvents butOK As System.Windows.Forms.Button
    Friend WithEvents lstPickList As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents imlPick As System.Windows.Forms.ImageList
    Friend WithEvents btHelp As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmFindStreetOrPlace))
        Me.btHelp = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.butFind = New System.Windows.Forms.Button()
        Me.txtSearchString = New System.Windows.Forms.TextBox()
        Me.chkFuzzy = New System.Windows.Forms.CheckBox()
        Me.butCancel = New System.Windows.Forms.Button()
        Me.butOK = New System.Windows.Forms.Button()
        Me.lstPickList = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.imlPick = New System.Windows.Forms.ImageList(Me.components)
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btHelp
        '
        Me.btHelp.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btHelp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btHelp.Location = New System.Drawing.Point(8, 216)
        Me.btHelp.Name = "btHelp"
        Me.btHelp.Size = New System.Drawing.Size(70, 23)
        Me.btHelp.TabIndex = 15
        Me.btHelp.Text = "&Help"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.butFind)
        Me.GroupBox1.Controls.Add(Me.txtSearchString)
        Me.GroupBox1.Controls.Add(Me.chkFuzzy)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(456, 80)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Search Criteria"
        '
        'butFind
        '
        Me.butFind.Enabled = False
        Me.butFind.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butFind.Image = CType(resources.GetObject("butFind.Image"), System.Drawing.Image)
        Me.butFind.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.butFind.Location = New System.Drawing.Point(360, 24)
        Me.butFind.Name = "butFind"
        Me.butFind.Size = New System.Drawing.Size(70, 23)
        Me.butFind.TabIndex = 12
        Me.butFind.Text = "&Find"
        '
        'txtSearchString
        '
        Me.txtSearchString.Location = New System.Drawing.Point(32, 24)
        Me.txtSearchString.Name = "txtSearchString"
        Me.txtSearchString.Size = New System.Drawing.Size(312, 20)
        Me.txtSearchString.TabIndex = 10
        Me.txtSearchString.Text = ""
        '
        'chkFuzzy
        '
        Me.chkFuzzy.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkFuzzy.Location = New System.Drawing.Point(32, 48)
        Me.chkFuzzy.Name = "chkFuzzy"
        Me.chkFuzzy.TabIndex = 11
        Me.chkFuzzy.Text = "Fuzzy"
        '
        'butCancel
        '
        Me.butCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.butCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butCancel.Location = New System.Drawing.Point(396, 216)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.Size = New System.Drawing.Size(70, 23)
        Me.butCancel.TabIndex = 13
        Me.butCancel.Text = "&Cancel"
        '
        'butOK
        '
        Me.butOK.Enabled = False
        Me.butOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butOK.Location = New System.Drawing.Point(320, 216)
        Me.butOK.Name = "butOK"
        Me.butOK.Size = New System.Drawing.Size(70, 23)
        Me.butOK.TabIndex = 12
        Me.butOK.Text = "&OK"
        '
        'lstPickList
        '
        Me.lstPickList.Activation = System.Windows.Forms.ItemActivation.TwoClick
        Me.lstPickList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.lstPickList.FullRowSelect = True
        Me.lstPickList.GridLines = True
        Me.lstPickList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lstPickList.HideSelection = False
        Me.lstPickList.Location = New System.Drawing.Point(8, 96)
        Me.lstPickList.MultiSelect = False
        Me.lstPickList.Name = "lstPickList"
        Me.lstPickList.Size = New System.Drawing.Size(456, 112)
        Me.lstPickList.TabIndex = 16
        Me.lstPickList.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "% Match"
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Description"
        Me.ColumnHeader2.Width = 392
        '
        'imlPick
        '
        Me.imlPick.ImageSize = New System.Drawing.Size(16, 16)
        Me.imlPick.ImageStream = CType(resources.GetObject("imlPick.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlPick.TransparentColor = System.Drawing.Color.Transparent
        '
        'frmFindStreetOrPlace
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(472, 246)
        Me.Controls.Add(Me.lstPickList)
        Me.Controls.Add(Me.btHelp)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.butCancel)
        Me.Controls.Add(Me.butOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFindStreetOrPlace"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Find Street"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
