Imports System.IO
Imports System.Runtime.InteropServices

Friend NotInheritable Class dialog
Inherits BravoMex.Controls.Form
	Private WithEvents	pn As New BravoMex.Controls.Button
	Private WithEvents	btn2 As New Button
	Private WithEvents	ds As New Button
	''' <summary>
	''' This box is read-only, so the folder changes only through the "..." browse dialog.
	''' </summary>
	Private WithEvents	dir As New TextBox

	Private WithEvents	npnl1 As New BravoMex.Controls.LineSeparator
	Private	eln As New Label
	Private	hl1 As New BravoMex.Controls.HeaderLabelIcon
	Private	ici As New BravoMex.Controls.Icon
	Private WithEvents	lci As New BravoMex.Controls.LinkLabel

	Private Const	NameCollisionText As String = "One of package filenames collides with archive filename."
	Private Const	NameCollisionCaption As String = "Name Collision"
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

	dir.Location = library.ScaledPoint(143, 86)
	dir.ReadOnly = True
	dir.Size = library.ScaledSize(254, 20)
	dir.TabIndex = 3
	dir.TabStop = false
	dir.Text = library.UnpackDir
	ds.Location = library.ScaledPoint(402, 85)
	ds.Size = library.ScaledSize(34, 24)
	ds.TabIndex = 4
	ds.Text = "..."
	ds.UseVisualStyleBackColor = true
	if library.UnpackDirFixed Then ds.Enabled = false

	btn2.DialogResult = DialogResult.Cancel
	btn2.Location = library.ScaledPoint(227, 124)
	btn2.Size = library.ScaledSize(67, 23)
	btn2.TabIndex = 2
	pn.TabStop = true
	btn2.Text = "C&ancel"
	btn2.UseVisualStyleBackColor = true
	pn.Location = library.ScaledPoint(300, 124)
	pn.Size = library.ScaledSize(136, 23)
	pn.TabIndex = 1
	pn.TabStop = true
	pn.Text = "&Unpack and launch"
	pn.UseVisualStyleBackColor = true
	' Must follow pn.Text, which states the action the header question asks about.
	if library.ElevationLevel>1 then pn.ff()

	eln.Location = library.ScaledPoint(12, 84)
	eln.Size = library.ScaledSize(126, 24)
	eln.TabIndex = 3
	eln.Text = "Application directory:"
	eln.TextAlign = System.Drawing.ContentAlignment.MiddleRight

	lci.SuspendLayout()
	lci.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
	lci.Location = library.ScaledPoint(56, 181)
	lci.Size = library.ScaledSize(380, 42)
	lci.TabIndex = 0
	lci.Text = "By using this application you acknowledge and agree with terms of its license agreement. Read license agreement."
	' Link offsets index into lci.Text: "license agreement" starts at 70 and runs 17 characters,
	' and "Read license agreement" starts at 89 and runs 22 characters. Both must be recounted if
	' the text changes.
	With lci.Links
		.Add(70,   17)
		.Add(89, 22)
	End With
	lci.ResumeLayout(false)
	
	ici.Location = library.ScaledPoint(12, 184)
	ici.Margin = library.ScaledPadding(3, 14, 3, 14)
	ici.Size = library.ScaledSize(32, 32)
	ici.TabIndex = 1
	ici.TabStop = false

	hl1.Dock = System.Windows.Forms.DockStyle.Top
	hl1.ForeColor = Drawing.Color.White
	hl1.Location = library.ScaledPoint(0, 0)
	hl1.Size = library.ScaledSize(450, 52)
	hl1.TabIndex = 2
	hl1.TabStop = false

	npnl1.Location = library.ScaledPoint(0, 165)
	npnl1.Size = library.ScaledSize(450, 2)
	npnl1.TabIndex = 5
	npnl1.TabStop = false

	ClientSize = library.ScaledSize(450, 232)
	With Me.Controls
		.Add(ici)
		.Add(hl1)
		.Add(eln)
		.Add(lci)
		.Add(npnl1)
		.Add(btn2)
		.Add(pn)
		.Add(dir)
		.Add(ds)
	End With
	MaximizeBox = false
	MinimizeBox = false
	MyClass.Font = library.DialogFont
	SizeGripStyle = SizeGripStyle.Hide
	StartPosition = FormStartPosition.CenterScreen
	' Runs after hl1 and pn have been added, because it sets their colour, text and focus.
	UpdateHeader()
	MyClass.ResumeLayout(true)
	End Sub

	Sub UpdateHeader()
	Dim bp, bv, bSize2 As IntPtr

	Try
		Dim vs As String = library.UnpackDir & "Ixratec Places.exe"
		' A size of 0 means the executable is missing or has no version resource, which falls
		' through to a fresh unpack.
		Dim bSize As Integer = library.GetFileVersionInfoSize(vs, IntPtr.Zero)
		If bSize > 0 Then
			Dim MajorVersion, MinorVersion, BuildVersion, RevisionVersion As Short

			Try
			bp	= Marshal.AllocHGlobal(bSize)

			If library.GetFileVersionInfo(vs, 0, bSize, bp) Then
			' bv points inside the bp buffer, so all reads must finish before the Finally block
			' frees bp. GoTo leaves through the Finally block, so bp is freed on every path.
			If library.VerQueryValue(bp, "\", bv, bSize2) Then
				' These read 16-bit words from the fixed version block returned for "\". Short is
				' signed, so a word above 32767 reads as negative.
				MajorVersion	= Marshal.ReadInt16(bv, 18)
				MinorVersion	= Marshal.ReadInt16(bv, 16)
				BuildVersion	= Marshal.ReadInt16(bv, 22)
				RevisionVersion	= Marshal.ReadInt16(bv, 20)
			Else
				GoTo Unpack
			End If
			Else
				GoTo Unpack
			End If

			Finally
			If IntPtr.Zero<>bp Then Marshal.FreeHGlobal(bp)
			End Try

			If MajorVersion = 19 AndAlso MinorVersion = 10 AndAlso BuildVersion = 13 AndAlso RevisionVersion = 0 Then
				hl1.BackColor = library.UnpackAgainColor
				hl1.Text = UnpackAgainQuestion
				Me.Text = UnpackAgainTitle
			ElseIf MajorVersion > 2000 OrElse MajorVersion < 19 OrElse
				(MajorVersion = 19 AndAlso (MinorVersion < 10 OrElse
				(MinorVersion = 10 AndAlso (BuildVersion < 13 OrElse
				(BuildVersion = 13 AndAlso RevisionVersion <= 13))))) Then
				hl1.BackColor = library.UpdateColor
				hl1.Text = UpdateQuestion
				Me.Text = UpdateTitle
			Else
				hl1.BackColor = library.RevertColor
				hl1.Text = RevertQuestion
				Me.Text = RevertTitle
			End If

			pn.Focus()
			Exit Sub
		End If
	Catch
		'do not block.
	End Try

' Also reached after any exception above, because the Catch block only swallows it.
Unpack:
	hl1.BackColor = library.UnpackColor
	hl1.Text = UnpackQuestion
	Me.Text = UnpackTitle
	pn.Focus()
	End Sub


	Private Sub DirPreviewKeyDown(ByVal AJ As Object, ByVal e As PreviewKeyDownEventArgs) Handles dir.PreviewKeyDown
	Select Case e.KeyCode
	Case Keys.Enter
		' Enter here accepts as the unpack button does, through its name collision check.
		UnpackClick(AJ, e)
	Case Keys.Escape
		Me.Close()
	End Select
	End Sub

	Private Sub DialogKeyDown(ByVal AJ As Object, ByVal e As PreviewKeyDownEventArgs) Handles btn2.PreviewKeyDown,ds.PreviewKeyDown,pn.PreviewKeyDown
	If e.KeyCode = Keys.Escape then Me.Close()
	End Sub

	Private Sub CancelClick(ByVal s as object, ByVal e as EventArgs) _
	Handles btn2.Click
	Me.Close()
	End Sub


	Private Sub LicenseLinkClicked(ByVal s as Object, ByVal e as LinkLabelLinkClickedEventArgs) _
	Handles lci.LinkClicked
	If e.Button=MouseButtons.Left then

	Dim AbsolutePath As String = "http://www.vendor.example/Licenses/general.htm"

	Using dlg		= New dialogNavigate(AbsolutePath)
	' Only an explicit Yes in the privacy notice opens the page. No, Escape or closing the notice
	' returns here.
	If Not DialogResult.Yes = dlg.ShowDialog(Nothing) then
		Exit Sub
	End If
	End Using

	' Using accepts Nothing, which Process.Start can return for a URL.
	Try
	Using Process.Start(AbsolutePath)
	End Using
	Catch ex As ComponentModel.Win32Exception
	' Mono can't hand an address to the desktop itself; its xdg-open opens it in the browser.
	Using Process.Start("xdg-open", """" & AbsolutePath & """")
	End Using
	End Try

	End If
	End Sub


	Private Sub UnpackClick(ByVal AJ As Object, ByVal e As System.EventArgs) Handles pn.Click
	Try
	' An empty or invalid path throws here, and the Catch block leaves the dialog open.
	Dim NPD = Path.GetFullPath(dir.Text)
	' A trailing backslash is required before the executable name is appended. Example: C:\Apps
	' becomes C:\Apps\.
	If NPD.Chars(NPD.Length - 1)<>"\"c Then _
	NPD &= "\"

	If library.PackagePath.Equals(NPD & "Ixratec Places.exe", StringComparison.OrdinalIgnoreCase) Then

	Dim sy = MsgBox(NameCollisionText, MsgBoxStyle.RetryCancel, NameCollisionCaption)
	If MsgBoxResult.Retry = sy Then
		Using fd As New FolderBrowserDialog
		fd.Description = SelectDirectoryDescription

		' Repeats until a folder without a collision is chosen (Exit Do), or the user cancels
		' (Exit Sub).
		Do
		fd.SelectedPath = NPD

		Select Case fd.ShowDialog(Me)
		Case DialogResult.OK

			NPD = Path.GetFullPath(fd.SelectedPath)
			If NPD.Chars(NPD.Length - 1)<>"\"c Then _
			NPD &= "\"
	
			If Not library.PackagePath.Equals(NPD & "Ixratec Places" & ".exe", StringComparison.OrdinalIgnoreCase) Then
				Exit Do
			Else
				sy = MsgBox(NameCollisionText, MsgBoxStyle.RetryCancel, NameCollisionCaption)
				If MsgBoxResult.Retry = sy Then Continue Do Else Exit Sub
			End If

		Case Else
			Exit Sub
		End Select
		Loop Until False
		End Using

		library.UnpackDir = NPD

	Else
		Exit Sub
	End If
	End If

	dir.Text = NPD
	DialogResult = DialogResult.OK
	MyClass.Close()
	Catch
	'do not block.
	End Try

	End Sub

	Private Sub BrowseClick(ByVal s As Object, ByVal e As System.EventArgs) _
	Handles ds.Click
		Try
		Using fd		= New FolderBrowserDialog
		fd.Description	= SelectDirectoryDescription
		Dim NPD As String
		Do
		fd.SelectedPath = dir.Text
		Select Case fd.ShowDialog(Me)
		Case System.Windows.Forms.DialogResult.OK
			NPD	= Path.GetFullPath(fd.SelectedPath)

			If Not NPD.Chars(NPD.Length - 1)="\"c Then _
			NPD &= "\"
			If Not library.PackagePath.Equals(NPD & "Ixratec Places" & ".exe", StringComparison.OrdinalIgnoreCase) Then
				Exit Do
			End If
			If MsgBox(NameCollisionText, MsgBoxStyle.RetryCancel, NameCollisionCaption) <> MsgBoxResult.Retry Then
				Exit Sub
			End If

		Case Else
			Exit Sub
		End Select
		Loop Until False
		dir.Text = NPD
		' library.UnpackDir must be set before UpdateHeader, which reads the installed version from
		' this folder.
		library.UnpackDir = NPD
		UpdateHeader()
		End Using
		Catch
		'do not block.
		End Try
	End Sub
End Class
