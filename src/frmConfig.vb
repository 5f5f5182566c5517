''' <summary>
''' Edits the shared ConfigTemp settings: loading copies its values into the text boxes, OK builds a
''' fresh packet from them and closes with DialogResult OK, and Cancel closes without touching
''' ConfigTemp.
''' </summary>
Friend Class frmConfig
	
	Private Sub frmConfig_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		On Error GoTo ErrorHandler
		
		txtOCI.Text = ConfigTemp.Value("IP")
		txtEWS.Text = ConfigTemp.Value("EWS")
		txtUser.Text = ConfigTemp.Value("User")
		' The password is kept encoded in ConfigTemp, and OK_Click re-encodes it with EncodeText.
		txtPassword.Text = DecodeText(ConfigTemp.Value("Password"))
		txtTrunk.Text = ConfigTemp.Value("TrunkAccess")
		Exit Sub
		
ErrorHandler: 
		DealError(Err.Description & " @ devPBX.frmConfig.Form_Load")
		' Resume Next skips only the failing statement, so one bad field does not stop the others
		' from loading.
		Resume Next
	End Sub
	
	Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OkBtn.Click
		On Error GoTo ErrorHandler
		
		' Replacing the packet drops any key that is not written below.
		ConfigTemp = New UCClient.dbPacket
		ConfigTemp.Value("Caption") = "BroadSoft"
		ConfigTemp.Value("IP") = txtOCI.Text
		ConfigTemp.Value("EWS") = txtEWS.Text
		ConfigTemp.Value("User") = txtUser.Text
		ConfigTemp.Value("Password") = EncodeText(txtPassword.Text)
		ConfigTemp.Value("TrunkAccess") = txtTrunk.Text
		
		Me.DialogResult = Windows.Forms.DialogResult.OK
		Me.Close()
		
		Exit Sub
		
ErrorHandler: 
		DealError(Err.Description & " @ devPBX.frmConfig.OK_Click")
		Resume Next
	End Sub
	
	Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click
		On Error GoTo ErrorHandler
		
		Me.DialogResult = Windows.Forms.DialogResult.Cancel
		Me.Close()
		
		Exit Sub
		
ErrorHandler: 
		DealError(Err.Description & " @ devPBX.frmConfig.Cancel_Click")
		Resume Next
	End Sub
End Class
