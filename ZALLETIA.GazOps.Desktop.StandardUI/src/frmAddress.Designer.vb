Option Strict Off
Option Explicit On 
Partial Class frmAddress
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents lstPickList As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents btHelp As System.Windows.Forms.Button
    Friend WithEvents butCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents butFind As System.Windows.Forms.Button
    Friend WithEvents txtSearchString As System.Windows.Forms.TextBox
    Friend WithEvents chkFuzzy As System.Windows.Forms.CheckBox
    Friend WithEvents butOK As System.Windows.Forms.Button
    Friend WithEvents btPrevious As System.Windows.Forms.Button
    Friend WithEvents btSelect As System.Windows.Forms.Button
    Friend WithEvents lvPick As System.Windows.Forms.ImageList
    Friend WithEvents grpMatch As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtMatch As System.Windows.Forms.TextBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmAddress))
        Me.lstPickList = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.lvPick = New System.Windows.Forms.ImageList(Me.components)
        Me.btHelp = New System.Windows.Forms.Button()
        Me.butCancel = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.butFind = New System.Windows.Forms.Button()
        Me.txtSearchString = New System.Windows.Forms.TextBox()
        Me.chkFuzzy = New System.Windows.Forms.CheckBox()
        Me.butOK = New System.Windows.Forms.Button()
        Me.btPrevious = New System.Windows.Forms.Button()
        Me.btSelect = New System.Windows.Forms.Button()
        Me.grpMatch = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtMatch = New System.Windows.Forms.TextBox()
        Me.GroupBox1.SuspendLayout()
        Me.grpMatch.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstPickList
        '
        Me.lstPickList.Activation = System.Windows.Forms.ItemActivation.TwoClick
        Me.lstPickList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.lstPickList.FullRowSelect = True
        Me.lstPickList.GridLines = True
        Me.lstPickList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lstPickList.HideSelection = False
        Me.lstPickList.Location = New System.Drawing.Point(8, 100)
        Me.lstPickList.MultiSelect = False
        Me.lstPickList.Name = "lstPickList"
        Me.lstPickList.Size = New System.Drawing.Size(456, 152)
        Me.lstPickList.SmallImageList = Me.lvPick
        Me.lstPickList.TabIndex = 21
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
        'lvPick
        '
        Me.lvPick.ImageSize = New System.Drawing.Size(16, 16)
        Me.lvPick.ImageStream = CType(resources.GetObject("lvPick.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.lvPick.TransparentColor = System.Drawing.Color.Transparent
        '
        'btHelp
        '
        Me.btHelp.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btHelp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btHelp.Location = New System.Drawing.Point(8, 260)
        Me.btHelp.Name = "btHelp"
        Me.btHelp.Size = New System.Drawing.Size(70, 23)
        Me.btHelp.TabIndex = 20
        Me.btHelp.Text = "&Help"
        '
        'butCancel
        '
        Me.butCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.butCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butCancel.Location = New System.Drawing.Point(396, 260)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.Size = New System.Drawing.Size(70, 23)
        Me.butCancel.TabIndex = 18
        Me.butCancel.Text = "&Cancel"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.butFind)
        Me.GroupBox1.Controls.Add(Me.txtSearchString)
        Me.GroupBox1.Controls.Add(Me.chkFuzzy)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(456, 80)
        Me.GroupBox1.TabIndex = 19
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Search Criteria"
        '
        'butFind
        '
        Me.butFind.Enabled = False
        Me.butFind.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butFind.Image = CType(resources.GetObject("butFind.Image"), System.Drawing.Image)
        Me.butFind.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.butFind.Location = New System.Drawing.Point(368, 24)
        Me.butFind.Name = "butFind"
        Me.butFind.Size = New System.Drawing.Size(70, 23)
        Me.butFind.TabIndex = 12
        Me.butFind.Text = "&Find"
        '
        'txtSearchString
        '
        Me.txtSearchString.Location = New System.Drawing.Point(32, 24)
        Me.txtSearchString.Name = "txtSearchString"
        Me.txtSearchString.Size = New System.Drawing.Size(328, 20)
        Me.txtSearchString.TabIndex = 10
        Me.txtSearchString.Text = ""
        '
        'chkFuzzy
        '
        Me.chkFuzzy.Location = New System.Drawing.Point(32, 48)
        Me.chkFuzzy.Name = "chkFuzzy"
        Me.chkFuzzy.TabIndex = 11
        Me.chkFuzzy.Text = "Fuzzy"
        '
        'butOK
        '
        Me.butOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.butOK.Enabled = False
        Me.butOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butOK.Location = New System.Drawing.Point(320, 260)
        Me.butOK.Name = "butOK"
        Me.butOK.Size = New System.Drawing.Size(70, 23)
        Me.butOK.TabIndex = 17
        Me.butOK.Text = "&OK"
        '
        'btPrevious
        '
        Me.btPrevious.Enabled = False
        Me.btPrevious.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btPrevious.Location = New System.Drawing.Point(100, 260)
        Me.btPrevious.Name = "btPrevious"
        Me.btPrevious.Size = New System.Drawing.Size(70, 23)
        Me.btPrevious.TabIndex = 22
        Me.btPrevious.Text = "&Previous"
        '
        'btSelect
        '
        Me.btSelect.Enabled = False
        Me.btSelect.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btSelect.Location = New System.Drawing.Point(176, 260)
        Me.btSelect.Name = "btSelect"
        Me.btSelect.Size = New System.Drawing.Size(70, 23)
        Me.btSelect.TabIndex = 23
        Me.btSelect.Text = "&Select"
        '
        'grpMatch
        '
        Me.grpMatch.Controls.Add(Me.Label1)
        Me.grpMatch.Controls.Add(Me.txtMatch)
        Me.grpMatch.Location = New System.Drawing.Point(8, 92)
        Me.grpMatch.Name = "grpMatch"
        Me.grpMatch.Size = New System.Drawing.Size(456, 156)
        Me.grpMatch.TabIndex = 25
        Me.grpMatch.TabStop = False
        Me.grpMatch.Visible = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 52)
        Me.Label1.TabIndex = 26
        Me.Label1.Text = "Matchd Record:"
        '
        'txtMatch
        '
        Me.txtMatch.BackColor = System.Drawing.Color.White
        Me.txtMatch.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMatch.Location = New System.Drawing.Point(72, 20)
        Me.txtMatch.Multiline = True
        Me.txtMatch.Name = "txtMatch"
        Me.txtMatch.ReadOnly = True
        Me.txtMatch.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtMatch.Size = New System.Drawing.Size(368, 120)
        Me.txtMatch.TabIndex = 25
        Me.txtMatch.Text = Chr(9) & Chr(13) & Chr(10) & Chr(9) & "12 Sample Street" & Chr(13) & Chr(10) & Chr(9) & "Example Road" & Chr(13) & Chr(10) & Chr(9) & "Sampleton"
        '
        'frmAddress
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(472, 290)
        Me.Controls.Add(Me.lstPickList)
        Me.Controls.Add(Me.grpMatch)
        Me.Controls.Add(Me.btSelect)
        Me.Controls.Add(Me.btPrevious)
        Me.Controls.Add(Me.btHelp)
        Me.Controls.Add(Me.butCancel)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.butOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAddress"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Address Lookup"
        Me.GroupBox1.ResumeLayout(False)
        Me.grpMatch.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region

End Class
