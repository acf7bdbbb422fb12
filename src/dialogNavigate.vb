Friend Class dialogNavigate
Inherits BravoMex.Controls.Form

	''' <summary>
	''' Set on the first Shown event so the initial focus move runs once.
	''' </summary>
	Private								uch				As Boolean
	Private								ac				As BravoMex.Controls.ActionsList
	Private								hl1				As BravoMex.Controls.HeaderLabel
	Private	WithEvents					bcn				As Button
	Private	WithEvents					bok				As Button
	Private								l1				As Label
	Private								l2				As Label
	Private	WithEvents					txn				As TextBox

	Public Sub New(ByVal AbsolutePath As String)
	Dim cS		= library.ScaledSize(75, 23)
	MyClass.ac		= New BravoMex.Controls.ActionsList
	MyClass.bcn		= New Button
	MyClass.bok		= New Button
	MyClass.hl1		= New BravoMex.Controls.HeaderLabel
	MyClass.l1		= New Label
	MyClass.l2		= New Label
	MyClass.txn		= New TextBox

	MyClass.ac.SuspendLayout()
	MyClass.SuspendLayout()

	With MyClass.ac.Controls
		.Add(bcn)
		.Add(bok)
	End With

	MyClass.ac.Dock = DockStyle.Bottom
	MyClass.ac.Size = library.ScaledSize(496, 42)
	MyClass.ac.TabIndex = 4

	MyClass.bcn.Location = library.ScaledPoint(411, 11)
	MyClass.bcn.Size = cS
	MyClass.bcn.TabIndex = 0
	MyClass.bcn.Text = "No"
	MyClass.bcn.UseVisualStyleBackColor = True

	MyClass.bok.Location = library.ScaledPoint(330, 11)
	MyClass.bok.Size = cS
	MyClass.bok.TabIndex = 5
	MyClass.bok.Text = "Yes"
	MyClass.bok.UseVisualStyleBackColor = True

	MyClass.hl1.Dock = DockStyle.Top
	MyClass.hl1.BackColor = Drawing.Color.FromArgb(-5004344)
	MyClass.hl1.ForeColor = Drawing.Color.FromArgb(-1)
	MyClass.hl1.Size = library.ScaledSize(496, 45)
	MyClass.hl1.TabIndex = 1
	MyClass.hl1.Text = "Do you want to open this network resource?"

	MyClass.l1.Location = library.ScaledPoint(11, 92)
	MyClass.l1.Size = library.ScaledSize(475, 140)
	MyClass.l1.TabIndex = 3
	MyClass.l1.Text = "In context of personal data (information relating to an identified or identifiable person or entity) privacy please mind that when accessing network resource there might be system logs, statistics or any other as well as custom privacy policies and terms of use." & vbNewLine & vbNewLine & "System logs are information like for example IP address (unique number defining access point used to connect to given network resource), what made request, date and time of a request and what is requested - that server providing some network resource might store, when attempting to access network resource it might provide."

	MyClass.l2.Location = library.ScaledPoint(12, 60)
	MyClass.l2.AutoSize = True
	MyClass.l2.MaximumSize = library.ScaledSize(112, 17)
	MyClass.l2.TabIndex = 2
	MyClass.l2.Text = "Network resource:"

	MyClass.txn.Location = library.ScaledPoint(130, 57)
	MyClass.txn.ReadOnly = True
	MyClass.txn.Size = library.ScaledSize(356, 20)
	MyClass.txn.Text = AbsolutePath
	MyClass.txn.TabIndex = 2

	With MyClass.Controls
		.Add(l2)
		.Add(txn)
		.Add(l1)
		.Add(hl1)
		.Add(ac)
	End With

	MyClass.MaximizeBox = False
	MyClass.MinimizeBox = False
	MyClass.Font = library.DialogFont
	MyClass.ClientSize = library.ScaledSize(496, 275)
	MyClass.StartPosition = FormStartPosition.CenterScreen
	MyClass.Text = "Open Network Resource?"

	MyClass.ac.ResumeLayout(False)
	MyClass.ResumeLayout(True)
	End Sub


	Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
	MyBase.OnShown(e)
	If MyClass.uch=True then Exit Sub
	MyClass.uch	= true
	' Focus starts on No, so pressing Enter or Space right away declines.
	MyClass.bcn.Focus()
	End Sub

	''' <summary>
	''' Yes is the only result the caller accepts. Any other way of closing returns a result other
	''' than Yes.
	''' </summary>
	Private Sub Navigate()
	MyClass.DialogResult	= DialogResult.Yes
	MyClass.Close()
	End Sub

	Private Sub txnKeyDown(ByVal AV As Object, ByVal e As KeyEventArgs) Handles txn.KeyDown
	' Masking with Keys.KeyCode drops modifiers, so Shift+Enter also navigates. SuppressKeyPress
	' keeps the key from reaching the TextBox.
	Select Case e.KeyData And Keys.KeyCode
	Case Keys.Enter
		e.SuppressKeyPress = True
		MyClass.Navigate()
	Case Keys.Escape
		e.SuppressKeyPress = True
		MyClass.Close()
	End Select
	End Sub

	Private Sub DialogKeyDown(ByVal AU As Object, ByVal e As PreviewKeyDownEventArgs) _
	Handles Me.PreviewKeyDown, bcn.PreviewKeyDown, bok.PreviewKeyDown
	If (e.KeyData And Keys.KeyCode)=Keys.Escape then MyClass.Close()
	End Sub

	Private Sub OkClick(ByVal s as Object, ByVal e as EventArgs) _
	Handles bok.Click
	MyClass.Navigate()
	End Sub

	Private Sub CancelClick(ByVal s As Object, ByVal e As EventArgs) _
	Handles bcn.Click
	MyClass.Close()
	End Sub
End Class
