Option Strict Off
Option Explicit On
Partial Class frmSimpleAddress
#Region "Windows Form Designer generated code "
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSimpleAddress))
        Me.lstPickList = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.lvPick = New System.Windows.Forms.ImageList(Me.components)
        Me.grpMatch = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtMatch = New System.Windows.Forms.TextBox()
        Me.btSelect = New System.Windows.Forms.Button()
        Me.btPrevious = New System.Windows.Forms.Button()
        Me.btHelp = New System.Windows.Forms.Button()
        Me.butCancel = New System.Windows.Forms.Button()
        Me.butOK = New System.Windows.Forms.Button()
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
        Me.lstPickList.Location = New System.Drawing.Point(4, 12)
        Me.lstPickList.MultiSelect = False
        Me.lstPickList.Name = "lstPickList"
        Me.lstPickList.Size = New System.Drawing.Size(456, 152)
        Me.lstPickList.SmallImageList = Me.lvPick
        Me.lstPickList.TabIndex = 29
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
        'grpMatch
        '
        Me.grpMatch.Controls.Add(Me.Label1)
        Me.grpMatch.Controls.Add(Me.txtMatch)
        Me.grpMatch.Location = New System.Drawing.Point(4, 4)
        Me.grpMatch.Name = "grpMatch"
        Me.grpMatch.Size = New System.Drawing.Size(456, 156)
        Me.grpMatch.TabIndex = 32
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
        Me.txtMatch.Text = "" & Global.Microsoft.VisualBasic.ChrW(9) & "" & Global.Microsoft.VisualBasic.ChrW(13) & "" & Global.Microsoft.VisualBasic.ChrW(10) & "" & Global.Microsoft.VisualBasic.ChrW(9) & "12 Sample Street" & Global.Microsoft.VisualBasic.ChrW(13) & "" & Global.Microsoft.VisualBasic.ChrW(10) & "" & Global.Microsoft.VisualBasic.ChrW(9) & "Station Road" & Global.Microsoft.VisualBasic.ChrW(13) & "" & Global.Microsoft.VisualBasic.ChrW(10) & "" & Global.Microsoft.VisualBasic.ChrW(9) & "Exampleton"
        '
        'btSelect
        '
        Me.btSelect.Enabled = False
        Me.btSelect.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btSelect.Location = New System.Drawing.Point(172, 172)
        Me.btSelect.Name = "btSelect"
        Me.btSelect.Size = New System.Drawing.Size(70, 23)
        Me.btSelect.TabIndex = 31
        Me.btSelect.Text = "&Select"
        '
        'btPrevious
        '
        Me.btPrevious.Enabled = False
        Me.btPrevious.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btPrevious.Location = New System.Drawing.Point(96, 172)
        Me.btPrevious.Name = "btPrevious"
        Me.btPrevious.Size = New System.Drawing.Size(70, 23)
        Me.btPrevious.TabIndex = 30
        Me.btPrevious.Text = "&Previous"
        '
        'btHelp
        '
        Me.btHelp.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btHelp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btHelp.Location = New System.Drawing.Point(4, 172)
        Me.btHelp.Name = "btHelp"
        Me.btHelp.Size = New System.Drawing.Size(70, 23)
        Me.btHelp.TabIndex = 28
        Me.btHelp.Text = "&Help"
        '
        'butCancel
        '
        Me.butCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.butCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butCancel.Location = New System.Drawing.Point(392, 172)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.Size = New System.Drawing.Size(70, 23)
        Me.butCancel.TabIndex = 27
        Me.butCancel.Text = "&Cancel"
        '
        'butOK
        '
        Me.butOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.butOK.Enabled = False
        Me.butOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butOK.Location = New System.Drawing.Point(316, 172)
        Me.butOK.Name = "butOK"
        Me.butOK.Size = New System.Drawing.Size(70, 23)
        Me.butOK.TabIndex = 26
        Me.butOK.Text = "&OK"
        '
        'frmSimpleAddress
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(468, 201)
        Me.Controls.Add(Me.lstPickList)
        Me.Controls.Add(Me.grpMatch)
        Me.Controls.Add(Me.btSelect)
        Me.Controls.Add(Me.btPrevious)
        Me.Controls.Add(Me.btHelp)
        Me.Controls.Add(Me.butCancel)
        Me.Controls.Add(Me.butOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSimpleAddress"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmSimpleAddress"
        Me.grpMatch.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstPickList As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
	Friend WithEvents grpMatch As System.Windows.Forms.GroupBox
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents txtMatch As System.Windows.Forms.TextBox
    Friend WithEvents btSelect As System.Windows.Forms.Button
    Friend WithEvents btPrevious As System.Windows.Forms.Button
    Friend WithEvents btHelp As System.Windows.Forms.Button
    Friend WithEvents butCancel As System.Windows.Forms.Button
    Friend WithEvents butOK As System.Windows.Forms.Button
    Friend WithEvents lvPick As System.Windows.Forms.ImageList
#End Region
End Class
