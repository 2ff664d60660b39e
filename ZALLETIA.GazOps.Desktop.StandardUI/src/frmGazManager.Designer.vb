Partial Class frmGazManager
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	Friend WithEvents btRename As System.Windows.Forms.Button
	Friend WithEvents btDelete As System.Windows.Forms.Button
   Friend WithEvents btConfigure As System.Windows.Forms.Button
   Friend WithEvents btAdd As System.Windows.Forms.Button
   Friend WithEvents btClose As System.Windows.Forms.Button
   Friend WithEvents lstGaz As System.Windows.Forms.ListBox
   Friend WithEvents btHelp As System.Windows.Forms.Button
   <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
       Me.btRename = New System.Windows.Forms.Button
       Me.btDelete = New System.Windows.Forms.Button
       Me.btConfigure = New System.Windows.Forms.Button
       Me.btAdd = New System.Windows.Forms.Button
       Me.btClose = New System.Windows.Forms.Button
       Me.lstGaz = New System.Windows.Forms.ListBox
       Me.btHelp = New System.Windows.Forms.Button
       Me.SuspendLayout()
       '
       'btRename
       '
       Me.btRename.FlatStyle = System.Windows.Forms.FlatStyle.Popup
       Me.btRename.Location = New System.Drawing.Point(240, 8)
       Me.btRename.Name = "btRename"
       Me.btRename.Size = New System.Drawing.Size(70, 23)
       Me.btRename.TabIndex = 1
       Me.btRename.Text = "&Rename"
       '
       'btDelete
       '
       Me.btDelete.FlatStyle = System.Windows.Forms.FlatStyle.Popup
       Me.btDelete.Location = New System.Drawing.Point(240, 36)
       Me.btDelete.Name = "btDelete"
       Me.btDelete.Size = New System.Drawing.Size(70, 23)
       Me.btDelete.TabIndex = 2
       Me.btDelete.Text = "&Delete"
       '
       'btConfigure
       '
       Me.btConfigure.FlatStyle = System.Windows.Forms.FlatStyle.Popup
       Me.btConfigure.Location = New System.Drawing.Point(240, 64)
       Me.btConfigure.Name = "btConfigure"
       Me.btConfigure.Size = New System.Drawing.Size(70, 23)
       Me.btConfigure.TabIndex = 3
       Me.btConfigure.Text = "C&onfigure"
       '
       'btAdd
       '
       Me.btAdd.FlatStyle = System.Windows.Forms.FlatStyle.Popup
       Me.btAdd.Location = New System.Drawing.Point(240, 92)
       Me.btAdd.Name = "btAdd"
       Me.btAdd.Size = New System.Drawing.Size(70, 23)
       Me.btAdd.TabIndex = 4
       Me.btAdd.Text = "&Add"
       '
       'btClose
       '
       Me.btClose.DialogResult = System.Windows.Forms.DialogResult.OK
       Me.btClose.FlatStyle = System.Windows.Forms.FlatStyle.Popup
       Me.btClose.Location = New System.Drawing.Point(240, 184)
       Me.btClose.Name = "btClose"
       Me.btClose.Size = New System.Drawing.Size(70, 23)
       Me.btClose.TabIndex = 5
       Me.btClose.Text = "&Close"
       '
       'lstGaz
       '
       Me.lstGaz.Location = New System.Drawing.Point(16, 8)
       Me.lstGaz.Name = "lstGaz"
       Me.lstGaz.Size = New System.Drawing.Size(216, 199)
       Me.lstGaz.Sorted = True
       Me.lstGaz.TabIndex = 6
       '
       'btHelp
       '
       Me.btHelp.FlatStyle = System.Windows.Forms.FlatStyle.Popup
       Me.btHelp.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
       Me.btHelp.Location = New System.Drawing.Point(240, 156)
       Me.btHelp.Name = "btHelp"
       Me.btHelp.Size = New System.Drawing.Size(70, 23)
       Me.btHelp.TabIndex = 17
       Me.btHelp.Text = "&Help"
       '
       'frmGazManager
       '
       Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
       Me.ClientSize = New System.Drawing.Size(318, 218)
       Me.Controls.Add(Me.btHelp)
       Me.Controls.Add(Me.lstGaz)
       Me.Controls.Add(Me.btClose)
       Me.Controls.Add(Me.btAdd)
       Me.Controls.Add(Me.btConfigure)
       Me.Controls.Add(Me.btDelete)
       Me.Controls.Add(Me.btRename)
       Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
       Me.MaximizeBox = False
       Me.MinimizeBox = False
       Me.Name = "frmGazManager"
       Me.ShowInTaskbar = False
       Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
       Me.Text = "Manage Gazetteer Services"
       Me.ResumeLayout(False)

   End Sub

End Class
