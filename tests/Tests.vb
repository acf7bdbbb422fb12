''' <summary>
''' Tests drive the unpacking program's dialogs and unpack steps with no person present. Press
''' starts a timer that clicks a button by its caption once a visible form holds it, and Find walks
''' a control tree to locate that button. Xdotool drives the windows of separate processes. The
''' shared constructor calls Program.Initialize once, before any test runs. Most tests point
''' library.UnpackDir at a fresh temp folder before building a dialog or unpacking.
''' </summary>
Public Class Tests
    ''' <summary>
    ''' The test assembly's folder; the stub application and the test's own files are found relative
    ''' to it.
    ''' </summary>
    Private Shared ReadOnly Here As String = IO.Path.GetDirectoryName(GetType(Tests).Assembly.Location)

    Shared Sub New()
        Program.Initialize()
    End Sub

    ''' <summary>
    ''' Each call makes a new, randomly named folder under the temp path, so tests never share
    ''' files.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    End Function

    ''' <summary>
    ''' Depth-first search: a button whose text equals the caption exactly, &amp; mnemonic included,
    ''' returns at once; otherwise each child is searched in turn; Nothing if no match.
    ''' </summary>
    Private Shared Function Find(c As Control, caption As String) As Button
        For Each x As Control In c.Controls
            If TypeOf x Is Button AndAlso x.Text = caption Then Return x
            Find = Find(x, caption)
            If Find IsNot Nothing Then Return Find
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Clicks the button with this caption once a form that holds it shows.
    ''' </summary>
    Private Shared Function Press(caption As String) As Timer
        ' The timer ticks on the UI thread every 100 ms, so it still fires while a modal dialog's
        ' message loop runs; disposing the returned timer stops it if no button ever showed.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   Dim b As Button = Find(f, caption)
                                   If f.Visible AndAlso b IsNot Nothing Then
                                       ' Stopped before the click so a later tick cannot press
                                       ' again while the click is handled.
                                       t.Stop()
                                       b.PerformClick()
                                       Return
                                   End If
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' Runs xdotool. It ends with 1 on an X error, as when a window goes away while it searches; the
    ''' search is then run again.
    ''' </summary>
    Private Shared Function Xdotool(args As String) As Integer
        Dim code As Integer
        ' Runs at most three times; each run waits up to 60 s, a hung run is killed and counts as
        ' -1, and only exit code 1 leads to another try.
        For attempt As Integer = 1 To 3
            Using p As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False})
                If Not p.WaitForExit(60000) Then p.Kill()
                code = If(p.HasExited, p.ExitCode, -1)
            End Using
            If code <> 1 Then Exit For
        Next
        Return code
    End Function

    <Fact>
    Sub HeaderTellsTheFoldersState()
        Dim d As String = NewFolder()
        library.UnpackDir = d & "\"
        For Each c As String() In {
            ({Nothing, "Unpack Ixratec Places"}),
            ({IO.Path.Combine(Here, "..\..\..\..\stubs\payload\bin\Debug\net48\Ixratec Places.exe"), "Unpack again Ixratec Places"}),
            ({IO.Path.Combine(Here, "xunit.core.dll"), "Update Ixratec Places"}),
            ({IO.Path.Combine(Here, "BravoMex.Tests.dll"), "Revert Ixratec Places"})}
            ' The first case leaves the folder empty; later cases copy a different file over the
            ' same target, and the expected title shows how the dialog judges that file.
            If c(0) IsNot Nothing Then IO.File.Copy(c(0), IO.Path.Combine(d, "Ixratec Places.exe"), True)
            Using f As New dialog
                Assert.Equal(c(1), f.Text)
            End Using
        Next
    End Sub

    <Fact>
    Sub UnpackPutsTheApplicationInAFreshFolderAndStartsIt()
        Dim d As String = NewFolder()
        library.UnpackDir = d & "\"
        ' The clicker must start before Unpack, which blocks while its dialog shows.
        Using Press("&Unpack and launch")
            Program.Unpack()
        End Using
        Program.DeleteCab()
        Assert.Equal("19.10.13.0", FileVersionInfo.GetVersionInfo(IO.Path.Combine(d, "Ixratec Places.exe")).FileVersion)
        ' The started application shows its window; closing it ends it.
        Assert.Equal(0, Xdotool("search --sync --onlyvisible --name ""^Ixratec Places$"" windowkill"))
    End Sub

    <Fact>
    Sub UnpackIntoAFolderThatCantBeMadeThrows()
        ' GetTempFileName creates a file, so no folder can be made at that path, and Unpack throws
        ' IOException.
        library.UnpackDir = IO.Path.GetTempFileName() & "\"
        Using Press("&Unpack and launch")
            Assert.Throws(Of IO.IOException)(Sub() Program.Unpack())
        End Using
        Program.DeleteCab()
    End Sub

    <Fact>
    Sub LicenceQuestionAnswersYesOnlyOnYes()
        For Each c As String In {"Yes", "No"}
            ' The first pass clicks Yes and the second No; only Yes must yield DialogResult.Yes.
            Using f As New dialogNavigate("http://www.vendor.example/"), t As Timer = Press(c)
                Assert.Equal(c = "Yes", f.ShowDialog(Nothing) = DialogResult.Yes)
            End Using
        Next
    End Sub

    <Fact>
    Sub FailedUnpackSavesAnErrorReportAndExitsWithItsCode()
        Dim report As String = IO.Path.Combine(NewFolder(), "report.txt")
        ' Runs the program under mono, passing a temp file's path as its argument, then drives its
        ' windows from outside.
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(Here, "BravoMex.exe") & """ """ & IO.Path.GetTempFileName() & """") With {.UseShellExecute = False})
            Try
                ' Mono names each control's window by its text, so the buttons are found and clicked.
                Assert.Equal(0, Xdotool("search --sync --onlyvisible --name ""^&Unpack and launch$"" mousemove --window %1 5 5 sleep 0.5 click 1"))
                Assert.Equal(0, Xdotool("search --sync --onlyvisible --name ""^Yes$"" mousemove --window %1 5 5 sleep 0.5 click 1"))
                ' The suggested file name shows once the save dialog is ready; the path replaces it.
                Assert.Equal(0, Xdotool("search --sync --onlyvisible --name ""error report \(.*\)\.txt$"" mousemove --window %1 5 5 click 1 key ctrl+a type """ & report & """"))
                Xdotool("key Return")
                Assert.True(p.WaitForExit(60000))
                ' IOException's HRESULT, 0x80131620, of which the exit status keeps the low byte.
                Assert.Equal(&H20, p.ExitCode)
            Finally
                ' Kills the program if a failed step left it running, so the test run does not
                ' hang.
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
        Dim s As String = IO.File.ReadAllText(report)
        Assert.StartsWith("NP20191013", s)
        Assert.Contains("1:System.IO.IOException", s)
    End Sub
End Class
