' Shows the modal form that asks where to unpack the application and whether to unpack, update,
' revert or unpack again. The constructor lays out the controls and calls UpdateHeader, which
' reads the product version of the executable already in library.UnpackDir and chooses the header
' colour, question and window title from it. BrowseClick and UnpackClick both turn a chosen folder
' into a full path ending in a backslash. They refuse any folder where the executable path would
' equal library.PackagePath. Accepting closes the form with OK and the folder in txtDir; the
' license link opens an address only after dialogNavigate confirms.
Imports System.IO
Imports System.Runtime.InteropServices

Friend NotInheritable Class dialog
Inherits BravoMex.Controls.Form
	Private WithEvents	btnUnpack As New BravoMex.Controls.Button
	Private WithEvents	btnCancel As New Button
	Private WithEvents	btnBrowse As New Button
	Private WithEvents	txtDir As New TextBox

	Private WithEvents	separator As New BravoMex.Controls.LineSeparator
	Private	lblDir As New Label
	Private	header As New BravoMex.Controls.HeaderLabelIcon
	Private	picIcon As New BravoMex.Controls.Icon
	Private WithEvents	lnkLicense As New BravoMex.Controls.LinkLabel

	''' <summary>
	''' Both BrowseClick and UnpackClick show this with Retry and Cancel when a folder would put the
	''' executable at library.PackagePath.
	''' </summary>
	Private Const	NameCollisionText As String = "One of package filenames collides with archive filename."
	Private Const	NameCollisionCaption As String = "Name Collision"
	''' <summary>
	''' Each title pairs with the question of the same kind, and UpdateHeader always sets a pair
	''' together with a header colour.
	''' </summary>
	Private Const	UnpackTitle As String = "Unpack Ixratec Places"
	Private Const	UpdateTitle As String = "Update Ixratec Places"
	Private Const	RevertTitle As String = "Revert Ixratec Places"
	Private Const	UnpackAgainTitle As String = "Unpack again Ixratec Places"
	Private Const	UnpackQuestion As String = "Do you want to unpack Ixratec Places?"
	Private Const	UpdateQuestion As String = "Do you want to update Ixratec Places?"
	Private Const	RevertQuestion As String = "Do you want to revert Ixratec Places?"
	Private Const	UnpackAgainQuestion As String = "Do you want to again unpack Ixratec Places?"
	Private Const	SelectDirectoryDescription As String = "Select directory where application executable and data will be stored."


	Public Sub New()
	MyClass.SuspendLayout()

	txtDir.Location = library.ScaledPoint(143, 86)
	txtDir.ReadOnly = True
	txtDir.Size = library.ScaledSize(254, 20)
	txtDir.TabIndex = 3
	' The folder changes only through the browse dialog, but PreviewKeyDown still lets Enter
	' accept and Escape close while the box has focus.
	txtDir.TabStop = false
	txtDir.Text = library.UnpackDir
	btnBrowse.Location = library.ScaledPoint(402, 85)
	btnBrowse.Size = library.ScaledSize(34, 24)
	btnBrowse.TabIndex = 4
	btnBrowse.Text = "..."
	btnBrowse.UseVisualStyleBackColor = true
	' With library.UnpackDirFixed set, the folder can't be changed from this form, though Enter
	' and the unpack button still accept it.
	if library.UnpackDirFixed Then btnBrowse.Enabled = false

	btnCancel.DialogResult = DialogResult.Cancel
	btnCancel.Location = library.ScaledPoint(227, 124)
	btnCancel.Size = library.ScaledSize(67, 23)
	btnCancel.TabIndex = 2
	btnUnpack.TabStop = true
	btnCancel.Text = "C&ancel"
	btnCancel.UseVisualStyleBackColor = true
	btnUnpack.Location = library.ScaledPoint(300, 124)
	btnUnpack.Size = library.ScaledSize(136, 23)
	btnUnpack.TabIndex = 1
	btnUnpack.TabStop = true
	btnUnpack.Text = "&Unpack and launch"
	btnUnpack.UseVisualStyleBackColor = true
	' Must follow btnUnpack.Text, which states the action the header question asks about.
	if library.ElevationLevel>1 then btnUnpack.ShowShield()

	lblDir.Location = library.ScaledPoint(12, 84)
	lblDir.Size = library.ScaledSize(126, 24)
	lblDir.TabIndex = 3
	lblDir.Text = "Application directory:"
	lblDir.TextAlign = System.Drawing.ContentAlignment.MiddleRight

	lnkLicense.SuspendLayout()
	lnkLicense.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
	lnkLicense.Location = library.ScaledPoint(56, 181)
	lnkLicense.Size = library.ScaledSize(380, 42)
	lnkLicense.TabIndex = 0
	lnkLicense.Text = "By using this application you acknowledge and agree with terms of its license agreement. Read license agreement."
	' Link offsets index into lnkLicense.Text: "license agreement" starts at 70 and runs 17 characters,
	' and "Read license agreement" starts at 89 and runs 22 characters. Both must be recounted if
	' the text changes.
	With lnkLicense.Links
		.Add(70,   17)
		.Add(89, 22)
	End With
	lnkLicense.ResumeLayout(false)
	
	picIcon.Location = library.ScaledPoint(12, 184)
	picIcon.Margin = library.ScaledPadding(3, 14, 3, 14)
	picIcon.Size = library.ScaledSize(32, 32)
	picIcon.TabIndex = 1
	picIcon.TabStop = false

	header.Dock = System.Windows.Forms.DockStyle.Top
	header.ForeColor = Drawing.Color.White
	header.Location = library.ScaledPoint(0, 0)
	header.Size = library.ScaledSize(450, 52)
	header.TabIndex = 2
	header.TabStop = false

	separator.Location = library.ScaledPoint(0, 165)
	separator.Size = library.ScaledSize(450, 2)
	separator.TabIndex = 5
	separator.TabStop = false

	ClientSize = library.ScaledSize(450, 232)
	With Me.Controls
		.Add(picIcon)
		.Add(header)
		.Add(lblDir)
		.Add(lnkLicense)
		.Add(separator)
		.Add(btnCancel)
		.Add(btnUnpack)
		.Add(txtDir)
		.Add(btnBrowse)
	End With
	MaximizeBox = false
	MinimizeBox = false
	MyClass.Font = library.DialogFont
	SizeGripStyle = SizeGripStyle.Hide
	StartPosition = FormStartPosition.CenterScreen
	' Runs after header and btnUnpack have been added, because it sets their colour, text and
	' focus.
	UpdateHeader()
	MyClass.ResumeLayout(true)
	End Sub

	Sub UpdateHeader()
	Dim buffer, fixedInfo, fixedInfoLength As IntPtr

	Try
		' This is plain concatenation, so library.UnpackDir must already end in a separator;
		' BrowseClick and UnpackClick store it that way.
		Dim exePath As String = library.UnpackDir & "Ixratec Places.exe"
		' A size of 0 means the file is missing or has no version resource, and control drops
		' through to the Unpack label.
		Dim infoSize As Integer = library.GetFileVersionInfoSize(exePath, IntPtr.Zero)
		If infoSize > 0 Then
			Dim MajorVersion, MinorVersion, BuildVersion, RevisionVersion As Short

			Try
			buffer	= Marshal.AllocHGlobal(infoSize)

			If library.GetFileVersionInfo(exePath, 0, infoSize, buffer) Then
			' fixedInfo points inside buffer, so all reads must finish before the Finally block frees
			' buffer. GoTo leaves through the Finally block, so buffer is freed on every path.
			If library.VerQueryValue(buffer, "\", fixedInfo, fixedInfoLength) Then
				' The root block returned for "\" is a VS_FIXEDFILEINFO. Bytes 16 to 23 hold the
				' product version as two 32-bit values, each keeping its first component in the
				' upper 16 bits. Read little-endian, offset 18 gives major, 16 minor, 22 build and
				' 20 revision.
				MajorVersion	= Marshal.ReadInt16(fixedInfo, 18)
				MinorVersion	= Marshal.ReadInt16(fixedInfo, 16)
				BuildVersion	= Marshal.ReadInt16(fixedInfo, 22)
				RevisionVersion	= Marshal.ReadInt16(fixedInfo, 20)
			Else
				GoTo Unpack
			End If
			Else
				GoTo Unpack
			End If

			Finally
			If IntPtr.Zero<>buffer Then Marshal.FreeHGlobal(buffer)
			End Try

			If MajorVersion = 19 AndAlso MinorVersion = 10 AndAlso BuildVersion = 13 AndAlso RevisionVersion = 0 Then
				header.BackColor = library.UnpackAgainColor
				header.Text = UnpackAgainQuestion
				Me.Text = UnpackAgainTitle
			ElseIf MajorVersion > 2000 OrElse MajorVersion < 19 OrElse
				(MajorVersion = 19 AndAlso (MinorVersion < 10 OrElse
				(MinorVersion = 10 AndAlso (BuildVersion < 13 OrElse
				(BuildVersion = 13 AndAlso RevisionVersion <= 13))))) Then
				header.BackColor = library.UpdateColor
				header.Text = UpdateQuestion
				Me.Text = UpdateTitle
			Else
				header.BackColor = library.RevertColor
				header.Text = RevertQuestion
				Me.Text = RevertTitle
			End If

			' Exit Sub skips the Unpack label, which the Catch, both GoTo paths and a zero size
			' all reach.
			btnUnpack.Focus()
			Exit Sub
		End If
	Catch
		'do not block.
	End Try

Unpack:
	header.BackColor = library.UnpackColor
	header.Text = UnpackQuestion
	Me.Text = UnpackTitle
	btnUnpack.Focus()
	End Sub


	Private Sub DirPreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles txtDir.PreviewKeyDown
	Select Case e.KeyCode
	Case Keys.Enter
		' Enter here accepts as the unpack button does, through its name collision check.
		UnpackClick(sender, e)
	Case Keys.Escape
		Me.Close()
	End Select
	End Sub

	''' <summary>
	''' A modal form closed this way without a DialogResult reports Cancel to its caller.
	''' </summary>
	Private Sub DialogKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles btnCancel.PreviewKeyDown,btnBrowse.PreviewKeyDown,btnUnpack.PreviewKeyDown
	If e.KeyCode = Keys.Escape then Me.Close()
	End Sub

	Private Sub CancelClick(ByVal s as object, ByVal e as EventArgs) _
	Handles btnCancel.Click
	Me.Close()
	End Sub


	''' <summary>
	''' Both link ranges open the same address, and only a left click acts. Any dialogNavigate
	''' result other than Yes exits without opening it.
	''' </summary>
	Private Sub LicenseLinkClicked(ByVal s as Object, ByVal e as LinkLabelLinkClickedEventArgs) _
	Handles lnkLicense.LinkClicked
	If e.Button=MouseButtons.Left then

	Dim url As String = "http://www.vendor.example/Licenses/general.htm"

	Using dlg		= New dialogNavigate(url)
	If Not DialogResult.Yes = dlg.ShowDialog(Nothing) then
		Exit Sub
	End If
	End Using

	Try
	' The Using only disposes the returned Process, and a Nothing result is allowed there.
	Using Process.Start(url)
	End Using
	Catch ex As ComponentModel.Win32Exception
	' Mono can't hand an address to the desktop itself; its xdg-open opens it in the browser.
	Using Process.Start("xdg-open", """" & url & """")
	End Using
	End Try

	End If
	End Sub


	''' <summary>
	''' GetFullPath throws on an empty or invalid path; the Catch swallows that, so the form stays
	''' open. On a collision, Retry starts a folder browser loop that runs until a non-colliding
	''' folder is picked. Cancel in the message box or the browser leaves the form open and
	''' unchanged. Only the collision path writes library.UnpackDir here.
	''' </summary>
	Private Sub UnpackClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUnpack.Click
	Try
	Dim newDir = Path.GetFullPath(txtDir.Text)
	' Example: C:\Apps becomes C:\Apps\, so the check below tests C:\Apps\ followed by the
	' executable file name.
	If newDir.Chars(newDir.Length - 1)<>"\"c Then _
	newDir &= "\"

	If library.PackagePath.Equals(newDir & "Ixratec Places.exe", StringComparison.OrdinalIgnoreCase) Then

	Dim answer = MsgBox(NameCollisionText, MsgBoxStyle.RetryCancel, NameCollisionCaption)
	If MsgBoxResult.Retry = answer Then
		Using fd As New FolderBrowserDialog
		fd.Description = SelectDirectoryDescription

		Do
		' Each pass reopens the browser at the last folder picked, including a colliding one.
		fd.SelectedPath = newDir

		Select Case fd.ShowDialog(Me)
		Case DialogResult.OK

			newDir = Path.GetFullPath(fd.SelectedPath)
			If newDir.Chars(newDir.Length - 1)<>"\"c Then _
			newDir &= "\"
	
			If Not library.PackagePath.Equals(newDir & "Ixratec Places.exe", StringComparison.OrdinalIgnoreCase) Then
				Exit Do
			Else
				answer = MsgBox(NameCollisionText, MsgBoxStyle.RetryCancel, NameCollisionCaption)
				If MsgBoxResult.Retry = answer Then Continue Do Else Exit Sub
			End If

		Case Else
			Exit Sub
		End Select
		Loop Until False
		End Using

		library.UnpackDir = newDir

	Else
		Exit Sub
	End If
	End If

	txtDir.Text = newDir
	' Setting DialogResult makes ShowDialog return OK once the form closes.
	DialogResult = DialogResult.OK
	MyClass.Close()
	Catch
	'do not block.
	End Try

	End Sub

	''' <summary>
	''' After a collision and Retry, the browser reopens at txtDir.Text, the folder from before
	''' browsing. A valid pick updates txtDir and library.UnpackDir and reruns UpdateHeader, so the
	''' header reflects any version already installed there.
	''' </summary>
	Private Sub BrowseClick(ByVal s As Object, ByVal e As System.EventArgs) _
	Handles btnBrowse.Click
		Try
		Using fd		= New FolderBrowserDialog
		fd.Description	= SelectDirectoryDescription
		Dim newDir As String
		Do
		fd.SelectedPath = txtDir.Text
		Select Case fd.ShowDialog(Me)
		Case System.Windows.Forms.DialogResult.OK
			newDir	= Path.GetFullPath(fd.SelectedPath)

			If Not newDir.Chars(newDir.Length - 1)="\"c Then _
			newDir &= "\"
			If Not library.PackagePath.Equals(newDir & "Ixratec Places.exe", StringComparison.OrdinalIgnoreCase) Then
				Exit Do
			End If
			If MsgBox(NameCollisionText, MsgBoxStyle.RetryCancel, NameCollisionCaption) <> MsgBoxResult.Retry Then
				Exit Sub
			End If

		Case Else
			Exit Sub
		End Select
		Loop Until False
		txtDir.Text = newDir
		' library.UnpackDir must be set before UpdateHeader, which reads the installed version from
		' this folder.
		library.UnpackDir = newDir
		UpdateHeader()
		End Using
		Catch
		'do not block.
		End Try
	End Sub
End Class
