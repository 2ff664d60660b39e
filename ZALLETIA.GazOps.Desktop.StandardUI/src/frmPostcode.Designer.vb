Partial Friend Class frmPostcode

#Region "Windows Form Designer generated code "
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub
	'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
	
	'Can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btHelp = New System.Windows.Forms.Button()
        Me.butCancel = New System.Windows.Forms.Button()
        Me.butOK = New System.Windows.Forms.Button()
        Me.fra = New System.Windows.Forms.GroupBox()
        Me.txtPostcode = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.fra.SuspendLayout()
        Me.SuspendLayout()
        '
        'btHelp
        '
        Me.btHelp.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btHelp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btHelp.Location = New System.Drawing.Point(12, 92)
        Me.btHelp.Name = "btHelp"
        Me.btHelp.Size = New System.Drawing.Size(70, 23)
        Me.btHelp.TabIndex = 22
        Me.btHelp.Text = "&Help"
        '
        'butCancel
        '
        Me.butCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.butCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butCancel.Location = New System.Drawing.Point(180, 92)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.Size = New System.Drawing.Size(70, 23)
        Me.butCancel.TabIndex = 21
        Me.butCancel.Text = "&Cancel"
        '
        'butOK
        '
        Me.butOK.Enabled = False
        Me.butOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butOK.Location = New System.Drawing.Point(104, 92)
        Me.butOK.Name = "butOK"
        Me.butOK.Size = New System.Drawing.Size(70, 23)
        Me.butOK.TabIndex = 20
        Me.butOK.Text = "&OK"
        '
        'fra
        '
        Me.fra.Controls.Add(Me.txtPostcode)
        Me.fra.Controls.Add(Me.Label1)
        Me.fra.Location = New System.Drawing.Point(8, 8)
        Me.fra.Name = "fra"
        Me.fra.Size = New System.Drawing.Size(242, 76)
        Me.fra.TabIndex = 19
        Me.fra.TabStop = False
        Me.fra.Text = "Enter Query"
        '
        'txtPostcode
        '
        Me.txtPostcode.Location = New System.Drawing.Point(55, 33)
        Me.txtPostcode.Name = "txtPostcode"
        Me.txtPostcode.Size = New System.Drawing.Size(162, 20)
        Me.txtPostcode.TabIndex = 0
        Me.txtPostcode.Text = ""
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(10, 35)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(68, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Search:"
        '
        'frmPostcode
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(258, 121)
        Me.Controls.Add(Me.btHelp)
        Me.Controls.Add(Me.butCancel)
        Me.Controls.Add(Me.butOK)
        Me.Controls.Add(Me.fra)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPostcode"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Postcode Lookup"
        Me.fra.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btHelp As System.Windows.Forms.Button
    Friend WithEvents butCancel As System.Windows.Forms.Button
    Friend WithEvents butOK As System.Windows.Forms.Button
    Friend WithEvents fra As System.Windows.Forms.GroupBox
    Friend WithEvents txtPostcode As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label

#End Region

End Class
