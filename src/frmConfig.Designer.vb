<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmConfig
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public WithEvents OkBtn As System.Windows.Forms.Button
	Public WithEvents Cancel As System.Windows.Forms.Button
	Public WithEvents txtOCI As System.Windows.Forms.TextBox
	Public WithEvents eLabel As System.Windows.Forms.Label
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfig))
		Me.OkBtn = New System.Windows.Forms.Button()
		Me.Cancel = New System.Windows.Forms.Button()
		Me.Frame1 = New System.Windows.Forms.GroupBox()
		Me.txtTrunk = New System.Windows.Forms.TextBox()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.txtPassword = New System.Windows.Forms.TextBox()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.txtUser = New System.Windows.Forms.TextBox()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.txtEWS = New System.Windows.Forms.TextBox()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.txtOCI = New System.Windows.Forms.TextBox()
		Me.eLabel = New System.Windows.Forms.Label()
		Me.Frame1.SuspendLayout()
		Me.SuspendLayout()
		'
		'OkBtn
		'
		Me.OkBtn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.OkBtn.BackColor = System.Drawing.SystemColors.Control
		Me.OkBtn.Cursor = System.Windows.Forms.Cursors.Default
		Me.OkBtn.ForeColor = System.Drawing.SystemColors.ControlText
		Me.OkBtn.Location = New System.Drawing.Point(138, 181)
		Me.OkBtn.Name = "OK"
		Me.OkBtn.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.OkBtn.Size = New System.Drawing.Size(73, 24)
		Me.OkBtn.TabIndex = 15
		Me.OkBtn.Text = "OK"
		Me.OkBtn.UseVisualStyleBackColor = True
		'
		'Cancel
		'
		Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Cancel.BackColor = System.Drawing.SystemColors.Control
		Me.Cancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Cancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Cancel.Location = New System.Drawing.Point(217, 181)
		Me.Cancel.Name = "Cancel"
		Me.Cancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Cancel.Size = New System.Drawing.Size(73, 24)
		Me.Cancel.TabIndex = 16
		Me.Cancel.Text = "Cancel"
		Me.Cancel.UseVisualStyleBackColor = True
		'
		'Frame1
		'
		Me.Frame1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Frame1.BackColor = System.Drawing.SystemColors.Control
		Me.Frame1.Controls.Add(Me.txtTrunk)
		Me.Frame1.Controls.Add(Me.Label4)
		Me.Frame1.Controls.Add(Me.txtPassword)
		Me.Frame1.Controls.Add(Me.Label3)
		Me.Frame1.Controls.Add(Me.txtUser)
		Me.Frame1.Controls.Add(Me.Label2)
		Me.Frame1.Controls.Add(Me.txtEWS)
		Me.Frame1.Controls.Add(Me.Label1)
		Me.Frame1.Controls.Add(Me.txtOCI)
		Me.Frame1.Controls.Add(Me.eLabel)
		Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame1.Location = New System.Drawing.Point(8, 8)
		Me.Frame1.Name = "Frame1"
		Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame1.Size = New System.Drawing.Size(282, 160)
		Me.Frame1.TabIndex = 0
		Me.Frame1.TabStop = False
		Me.Frame1.Text = "Configuration"
		'
		'txtTrunk
		'
		Me.txtTrunk.AcceptsReturn = True
		Me.txtTrunk.BackColor = System.Drawing.SystemColors.Window
		Me.txtTrunk.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtTrunk.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtTrunk.Location = New System.Drawing.Point(98, 128)
		Me.txtTrunk.MaxLength = 0
		Me.txtTrunk.Name = "txtTrunk"
		Me.txtTrunk.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtTrunk.Size = New System.Drawing.Size(105, 20)
		Me.txtTrunk.TabIndex = 14
		Me.txtTrunk.UseSystemPasswordChar = True
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.BackColor = System.Drawing.Color.Transparent
		Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label4.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Label4.Location = New System.Drawing.Point(17, 132)
		Me.Label4.Name = "Label4"
		Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label4.Size = New System.Drawing.Size(75, 13)
		Me.Label4.TabIndex = 13
		Me.Label4.Text = "&Trunk access:"
		'
		'txtPassword
		'
		Me.txtPassword.AcceptsReturn = True
		Me.txtPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.txtPassword.BackColor = System.Drawing.SystemColors.Window
		Me.txtPassword.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtPassword.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtPassword.Location = New System.Drawing.Point(97, 102)
		Me.txtPassword.MaxLength = 0
		Me.txtPassword.Name = "txtPassword"
		Me.txtPassword.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtPassword.Size = New System.Drawing.Size(169, 20)
		Me.txtPassword.TabIndex = 12
		Me.txtPassword.UseSystemPasswordChar = True
		'
		'Label3
		'
		Me.Label3.AutoSize = True
		Me.Label3.BackColor = System.Drawing.Color.Transparent
		Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label3.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Label3.Location = New System.Drawing.Point(16, 106)
		Me.Label3.Name = "Label3"
		Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label3.Size = New System.Drawing.Size(56, 13)
		Me.Label3.TabIndex = 11
		Me.Label3.Text = "&Password:"
		'
		'txtUser
		'
		Me.txtUser.AcceptsReturn = True
		Me.txtUser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.txtUser.BackColor = System.Drawing.SystemColors.Window
		Me.txtUser.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtUser.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtUser.Location = New System.Drawing.Point(97, 76)
		Me.txtUser.MaxLength = 0
		Me.txtUser.Name = "txtUser"
		Me.txtUser.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtUser.Size = New System.Drawing.Size(169, 20)
		Me.txtUser.TabIndex = 10
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.BackColor = System.Drawing.Color.Transparent
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Label2.Location = New System.Drawing.Point(16, 80)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(32, 13)
		Me.Label2.TabIndex = 9
		Me.Label2.Text = "&User:"
		'
		'txtEWS
		'
		Me.txtEWS.AcceptsReturn = True
		Me.txtEWS.BackColor = System.Drawing.SystemColors.Window
		Me.txtEWS.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtEWS.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtEWS.Location = New System.Drawing.Point(97, 50)
		Me.txtEWS.MaxLength = 0
		Me.txtEWS.Name = "txtEWS"
		Me.txtEWS.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtEWS.Size = New System.Drawing.Size(169, 20)
		Me.txtEWS.TabIndex = 8
		Me.txtEWS.UseSystemPasswordChar = True
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.BackColor = System.Drawing.Color.Transparent
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Label1.Location = New System.Drawing.Point(16, 54)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(67, 13)
		Me.Label1.TabIndex = 7
		Me.Label1.Text = "&EWS server:"
		'
		'txtOCI
		'
		Me.txtOCI.AcceptsReturn = True
		Me.txtOCI.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.txtOCI.BackColor = System.Drawing.SystemColors.Window
		Me.txtOCI.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtOCI.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtOCI.Location = New System.Drawing.Point(97, 24)
		Me.txtOCI.MaxLength = 0
		Me.txtOCI.Name = "txtOCI"
		Me.txtOCI.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtOCI.Size = New System.Drawing.Size(169, 20)
		Me.txtOCI.TabIndex = 2
		'
		'eLabel
		'
		Me.eLabel.AutoSize = True
		Me.eLabel.BackColor = System.Drawing.Color.Transparent
		Me.eLabel.Cursor = System.Windows.Forms.Cursors.Default
		Me.eLabel.ForeColor = System.Drawing.SystemColors.WindowText
		Me.eLabel.Location = New System.Drawing.Point(16, 28)
		Me.eLabel.Name = "eLabel"
		Me.eLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.eLabel.Size = New System.Drawing.Size(60, 13)
		Me.eLabel.TabIndex = 1
		Me.eLabel.Text = "&OCI server:"
		'
		'frmConfig
		'
		Me.AcceptButton = Me.OkBtn
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CancelButton = Me.Cancel
		Me.ClientSize = New System.Drawing.Size(300, 217)
		Me.Controls.Add(Me.OkBtn)
		Me.Controls.Add(Me.Cancel)
		Me.Controls.Add(Me.Frame1)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(112, 117)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmConfig"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "BroadSoft"
		Me.TopMost = True
		Me.Frame1.ResumeLayout(False)
		Me.Frame1.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
	Public WithEvents txtEWS As System.Windows.Forms.TextBox
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents txtTrunk As System.Windows.Forms.TextBox
	Public WithEvents Label4 As System.Windows.Forms.Label
	Public WithEvents txtPassword As System.Windows.Forms.TextBox
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents txtUser As System.Windows.Forms.TextBox
	Public WithEvents Label2 As System.Windows.Forms.Label
#End Region 
End Class
