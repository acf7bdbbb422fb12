''' <summary>
''' Asks for confirmation before an address is opened, showing it in a read-only box above a privacy
''' notice, with Yes and No in a strip docked at the bottom. Yes, or Enter in the address box, calls
''' Navigate, which sets DialogResult to Yes and closes. No, and Escape from the form, a button or
''' the box, close without setting it, so the modal caller sees Cancel. Enter and Escape in the box
''' are suppressed after handling. On first showing, focus moves to No, and shownOnce limits that
''' move to one time.
''' </summary>
Friend Class dialogNavigate
Inherits BravoMex.Controls.Form

	Private								shownOnce				As Boolean
	Private								actions				As BravoMex.Controls.ActionsList
	Private								header				As BravoMex.Controls.HeaderLabel
	Private	WithEvents					btnNo				As Button
	Private	WithEvents					btnYes				As Button
	Private								lblNotice				As Label
	Private								lblUrl				As Label
	Private	WithEvents					txtUrl				As TextBox

	Public Sub New(ByVal url As String)
	Dim buttonSize		= library.ScaledSize(75, 23)
	MyClass.actions		= New BravoMex.Controls.ActionsList
	MyClass.btnNo		= New Button
	MyClass.btnYes		= New Button
	MyClass.header		= New BravoMex.Controls.HeaderLabel
	MyClass.lblNotice		= New Label
	MyClass.lblUrl		= New Label
	MyClass.txtUrl		= New TextBox

	MyClass.actions.SuspendLayout()
	MyClass.SuspendLayout()

	With MyClass.actions.Controls
		.Add(btnNo)
		.Add(btnYes)
	End With

	MyClass.actions.Dock = DockStyle.Bottom
	MyClass.actions.Size = library.ScaledSize(496, 42)
	MyClass.actions.TabIndex = 4

	MyClass.btnNo.Location = library.ScaledPoint(411, 11)
	MyClass.btnNo.Size = buttonSize
	MyClass.btnNo.TabIndex = 0
	MyClass.btnNo.Text = "No"
	MyClass.btnNo.UseVisualStyleBackColor = True

	MyClass.btnYes.Location = library.ScaledPoint(330, 11)
	MyClass.btnYes.Size = buttonSize
	MyClass.btnYes.TabIndex = 5
	MyClass.btnYes.Text = "Yes"
	MyClass.btnYes.UseVisualStyleBackColor = True

	MyClass.header.Dock = DockStyle.Top
	MyClass.header.BackColor = Drawing.Color.FromArgb(-5004344)
	MyClass.header.ForeColor = Drawing.Color.White
	MyClass.header.Size = library.ScaledSize(496, 45)
	MyClass.header.TabIndex = 1
	MyClass.header.Text = "Do you want to open this network resource?"

	MyClass.lblNotice.Location = library.ScaledPoint(11, 92)
	MyClass.lblNotice.Size = library.ScaledSize(475, 140)
	MyClass.lblNotice.TabIndex = 3
	MyClass.lblNotice.Text = "In context of personal data (information relating to an identified or identifiable person or entity) privacy please mind that when accessing network resource there might be system logs, statistics or any other as well as custom privacy policies and terms of use." & vbNewLine & vbNewLine & "System logs are information like for example IP address (unique number defining access point used to connect to given network resource), what made request, date and time of a request and what is requested - that server providing some network resource might store, when attempting to access network resource it might provide."

	MyClass.lblUrl.Location = library.ScaledPoint(12, 60)
	MyClass.lblUrl.AutoSize = True
	MyClass.lblUrl.MaximumSize = library.ScaledSize(112, 17)
	MyClass.lblUrl.TabIndex = 2
	MyClass.lblUrl.Text = "Network resource:"

	MyClass.txtUrl.Location = library.ScaledPoint(130, 57)
	MyClass.txtUrl.ReadOnly = True
	MyClass.txtUrl.Size = library.ScaledSize(356, 20)
	MyClass.txtUrl.Text = url
	MyClass.txtUrl.TabIndex = 2

	With MyClass.Controls
		.Add(lblUrl)
		.Add(txtUrl)
		.Add(lblNotice)
		.Add(header)
		.Add(actions)
	End With

	MyClass.MaximizeBox = False
	MyClass.MinimizeBox = False
	MyClass.Font = library.DialogFont
	MyClass.ClientSize = library.ScaledSize(496, 275)
	MyClass.StartPosition = FormStartPosition.CenterScreen
	MyClass.Text = "Open Network Resource?"

	MyClass.actions.ResumeLayout(False)
	MyClass.ResumeLayout(True)
	End Sub


	Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
	MyBase.OnShown(e)
	If MyClass.shownOnce=True then Exit Sub
	MyClass.shownOnce	= true
	MyClass.btnNo.Focus()
	End Sub

	Private Sub Navigate()
	MyClass.DialogResult	= DialogResult.Yes
	MyClass.Close()
	End Sub

	Private Sub UrlKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtUrl.KeyDown
	Select Case e.KeyData And Keys.KeyCode
	Case Keys.Enter
		e.SuppressKeyPress = True
		MyClass.Navigate()
	Case Keys.Escape
		e.SuppressKeyPress = True
		MyClass.Close()
	End Select
	End Sub

	Private Sub DialogKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) _
	Handles Me.PreviewKeyDown, btnNo.PreviewKeyDown, btnYes.PreviewKeyDown
	If (e.KeyData And Keys.KeyCode)=Keys.Escape then MyClass.Close()
	End Sub

	Private Sub OkClick(ByVal s as Object, ByVal e as EventArgs) _
	Handles btnYes.Click
	MyClass.Navigate()
	End Sub

	Private Sub CancelClick(ByVal s As Object, ByVal e As EventArgs) _
	Handles btnNo.Click
	MyClass.Close()
	End Sub
End Class
