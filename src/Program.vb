' Unpacks an embedded cab resource into a chosen folder and starts the executable it contains, and
' turns any fatal exception into a prompt that can save a diagnostic report. Main registers the
' exception handlers. Initialize then fills library's shared values, and Unpack shows the dialog,
' copies the resource to a temporary cab and extracts it. It tries the Shell.Application COM
' object first and the expand tool second, then lowers the folder's integrity level and launches
' the program. cabPath and targetDir are module state, and DeleteCab runs on both the normal and
' the reporting exit paths so the temporary cab is removed.
Imports System.Runtime.InteropServices, System.Threading, System.Diagnostics, System.Threading.Thread, BravoMex.library
Friend Module Program
    Private Const AppTitle As String = "Ixratec Places Unpack Frontend"
    Private Const ff_n As Byte = 0, ff_e As Byte = 1, ff_s As Byte = 2, ff_p As Byte = 128, ff_r As Byte = 128
    ''' <summary>
    ''' reported is 0 until HandleException claims it with Interlocked.Exchange, which makes the
    ''' first exception on any thread the only one reported.
    ''' </summary>
    Private uf As Byte, reported As Integer
    ''' <summary>
    ''' cabPath stays Nothing until Unpack builds it, so DeleteCab does nothing when a failure comes
    ''' before that point.
    ''' </summary>
    Private cabPath As String, targetDir As String
    ''' <summary>
    ''' Fatal path: asks whether to save a report, then always ends the process through
    ''' ReportAndExit.
    ''' </summary>
    Private Sub ReportCriticalError(ex As Exception)
        ' Passes the Critical style; ReportAndExit adds the YesNo buttons and foreground flag to
        ' it.
        ReportAndExit(ex, AppTitle & " experienced critical error and will now terminate." & vbCrLf & vbCrLf & "Save error report?", AppTitle & " Critical Error", MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' Same flow as ReportCriticalError, but with a shorter message and the default OkOnly style,
    ''' so the box has only the YesNo buttons added later.
    ''' </summary>
    Private Sub ReportError(ex As Exception)
        ReportAndExit(ex, "Save error report?", AppTitle & " Error Report")
    End Sub
    ''' <summary>
    ''' The Finally block always runs DeleteCab and exits with the exception's HRESULT, whether the
    ''' user saves, declines or reporting fails.
    ''' </summary>
    Private Sub ReportAndExit(ex As Exception, message As String, title As String, Optional style As MsgBoxStyle = MsgBoxStyle.OkOnly)
        ' hresult starts at 0, so if GetHRForException itself throws, the Finally still exits with
        ' code 0.
        Dim hresult As Integer
        Try
            hresult = Marshal.GetHRForException(ex)
            ' Hex of a negative Integer gives its two's-complement digits; for example,
            ' -2147024809 shows as 0x80070057 in the title.
            If MsgBox(message, style Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.YesNo, title & " (0x" & Hex(hresult) & ")") = MsgBoxResult.Yes Then
                Try
                    Dim report As String
                    Dim sb As New Text.StringBuilder
                    With sb
                        ' Each section has its own Try, so a failing section leaves a marker from
                        ' F0 to F3 in its place and the later sections are still written.
                        Try
                            .Append("NP")
                            .AppendLine("20191013")
                        Catch
                            .AppendLine("F0")
                        End Try

                        Try
                            With Environment.Version
                                sb.Append(.Major.ToString())
                                sb.Append("."c)
                                sb.AppendLine(.Minor.ToString())
                            End With
                            With Environment.OSVersion.Version
                                sb.Append(.Major.ToString())
                                sb.Append("."c)
                                sb.Append(.Minor.ToString())
                                sb.Append("."c)
                                sb.AppendLine(.Build.ToString())
                            End With
                            With My.Computer.Info
                                ' Shifting right by 20 divides by 1,048,576, giving whole
                                ' mebibytes; 8,589,934,592 bytes becomes 8192mb.
                                sb.AppendLine((.AvailablePhysicalMemory >> 20).ToString() & "mb " & (.TotalPhysicalMemory >> 20).ToString() & "mb")
                                sb.AppendLine((.AvailableVirtualMemory >> 20).ToString() & "mb " & (.TotalVirtualMemory >> 20).ToString() & "mb")
                            End With
                        Catch
                            .AppendLine("F1")
                        End Try

                        Try
                            ' A scale of 1.25 is written as "125%".
                            .AppendLine((library.ScaleX * 100).ToString() & "%")
                            .AppendLine((library.ScaleY * 100).ToString() & "%")
                            ' IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one.
                            If IntPtr.Size = 8 Then
                                .AppendLine("x64")
                            Else
                                .AppendLine("x32")
                            End If
                            .AppendLine(library.PackagePath)
                        Catch
                            .AppendLine("F2")
                        End Try

                        Try
                            ' Walks the InnerException chain from the outermost exception inward
                            ' and writes fields 0 to 9 for each one. A field that throws, such as
                            ' a member read from a TargetSite of Nothing, ends the whole chain
                            ' with F3.
                            While ex IsNot Nothing
                                .AppendLine("0:" & ex.Message)
                                .AppendLine("1:" & ex.GetType().ToString())
                                .AppendLine("2:" & ex.StackTrace.ToString())
                                With ex.TargetSite
                                    sb.AppendLine("3:" & .Name)
                                    With .ReflectedType
                                        sb.AppendLine("4:" & .Name)
                                        sb.AppendLine("5:" & .Namespace)
                                        sb.AppendLine("6:" & .Module.FullyQualifiedName)
                                    End With
                                    With .DeclaringType
                                        sb.AppendLine("7:" & .Name)
                                        sb.AppendLine("8:" & .Namespace)
                                        sb.AppendLine("9:" & .Module.FullyQualifiedName)
                                    End With
                                End With
                                ex = ex.InnerException
                            End While
                        Catch
                            .AppendLine("F3")
                        End Try

                        If .Length = 0 Then Throw New ArgumentNullException()
                        report = .ToString()
                    End With

                    ' A failure in the dialog or in the write falls into the Catch, which offers
                    ' the clipboard as a second route. Cancelling the dialog only shows a notice.
                    Try
                        Using saveDialog As New SaveFileDialog()
                            saveDialog.AutoUpgradeEnabled = True
                            saveDialog.AddExtension = True
                            saveDialog.CreatePrompt = False
                            saveDialog.OverwritePrompt = True
                            saveDialog.Filter = "Error report|*.txt"
                            ' Ticks makes the suggested file name differ from one run to the next.
                            saveDialog.FileName = AppTitle & " error report (" & DateTime.Now.Ticks.ToString() & ").txt"
                            saveDialog.Title = "Save " & AppTitle & " Error Report"
                            If saveDialog.ShowDialog() = DialogResult.OK Then
                                IO.File.WriteAllText(saveDialog.FileName, report)
                            Else
                                MsgBox("Saving " & AppTitle & " error report has been canceled.", , "Saving " & AppTitle & " Error Report Canceled")
                            End If
                        End Using
                    Catch
                        If MsgBox("Saving " & AppTitle & " error report has failed." & vbCrLf & vbCrLf & "Try copying error report to the clipboard?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, "Saving " & AppTitle & " Error Report Failure") = MsgBoxResult.Yes Then
                            Try
                                With New DataObject()
                                    .SetText(report, TextDataFormat.UnicodeText)
                                    ' Tries the clipboard up to 10 times, 100 ms apart. True keeps
                                    ' the data on the clipboard after the process exits.
                                    Clipboard.SetDataObject(report, True, 10, 100)
                                End With
                            Catch
                                MsgBox("Copying " & AppTitle & " error report to the clipboard has failed.", MsgBoxStyle.Critical, "Copying " & AppTitle & " Error Report Failure")
                            End Try
                        End If
                    End Try
                Catch
                    ' Any failure while building the report ends here, and the Finally still
                    ' deletes the cab and exits.
                    MsgBox("Generating " & AppTitle & " error report has failed.", MsgBoxStyle.Critical, "Generating " & AppTitle & " Error Report Failure")
                End Try
            End If
        Finally
            ' Environment.Exit does not return, so no caller of ReportAndExit runs code after it.
            DeleteCab()
            Environment.Exit(hresult)
        End Try
    End Sub
    Private Sub HandleException(ex As Exception)
        ' Exchange returns the previous value, so only the first caller sees 0. Every later caller
        ' sleeps forever at Sleep(-1) until the first report ends the process.
        If Interlocked.Exchange(reported, 1) = 0 Then
            ' The report's save dialog and clipboard need an STA thread, which a worker or pool
            ' thread is not, so its exception is reported on a new STA thread. Mono needs none, and
            ' there Exit can't end the process from another thread while this one waits here.
            If CurrentThread.GetApartmentState() = Threading.ApartmentState.STA OrElse Type.GetType("Mono.Runtime") IsNot Nothing Then
                ReportCriticalError(ex)
            Else
                ' Join keeps the faulting thread blocked until the report thread reaches
                ' Environment.Exit.
                Dim t As New Thread(Sub() ReportCriticalError(ex))
                t.SetApartmentState(Threading.ApartmentState.STA)
                t.Start()
                t.Join()
            End If
        Else
            Sleep(-1)
        End If
    End Sub
    Private Sub OnUnhandledException(s As Object, e As UnhandledExceptionEventArgs)
        HandleException(e.ExceptionObject)
    End Sub
    Private Sub OnThreadException(s As Object, e As Threading.ThreadExceptionEventArgs)
        HandleException(e.Exception)
    End Sub
    ''' <summary>
    ''' Sets targetDir to medium integrity with icacls. It waits at most 5 seconds and ignores any
    ''' failure.
    ''' </summary>
    Private Sub SetMediumIntegrity()
        Try
            ' The output is redirected and CreateNoWindow is set, so icacls shows no console
            ' window.
            Dim s As New ProcessStartInfo()
            s.UseShellExecute = False
            s.WorkingDirectory = PackageDir
            s.FileName = "icacls"
            s.CreateNoWindow = True
            s.RedirectStandardOutput = True
            s.Arguments = """" & targetDir & """ /setintegritylevel M"
            Using p As Process = Process.Start(s)
                ' WaitForExit(5000) gives up after 5 seconds even if icacls is still running; the
                ' Using then releases only the process handle.
                p.WaitForExit(5000)
            End Using
        Catch
        End Try
    End Sub
    Private Function ExtractWithShell(cab As String, targetDir As String, exe As String) As Boolean
        Try
            Dim folders As New Dictionary(Of String, Object)(16), folder As Object, target As Object, source As Object
            Dim lastDir As String = "", relativePath As String, targetPath As String, pathName As String
            Dim nameSpaceArgs() As Object = New Object(0) {}, copyArgs() As Object = New Object(1) {}, shellType As Type, shell As Object, prefixLength As Integer
            ' With True, an unregistered ProgID throws. The Catch turns that into False, so Unpack
            ' falls back to expand.
            shellType = Type.GetTypeFromProgID("Shell.Application", True)
            If shellType IsNot Nothing Then
                shell = Activator.CreateInstance(shellType)
                If shell IsNot Nothing Then
                    nameSpaceArgs(0) = cab
                    ' NameSpace on the cab path gives a folder view of the cab's entries, and
                    ' Nothing when the path cannot be opened.
                    source = shellType.InvokeMember("NameSpace", System.Reflection.BindingFlags.InvokeMethod, Nothing, shell, nameSpaceArgs)
                    If source IsNot Nothing Then
                        nameSpaceArgs(0) = targetDir
                        target = shellType.InvokeMember("NameSpace", System.Reflection.BindingFlags.InvokeMethod, Nothing, shell, nameSpaceArgs)
                        If target IsNot Nothing Then
                            folder = target
                            ' Item paths start with cab plus a separator. For cab "C:\a.cab" (8
                            ' chars), "C:\a.cab\sub\x.dll" gives relativePath "sub\x.dll". So
                            ' targetDir must end with a separator.
                            prefixLength = cab.Length + 1
                            ' CopyHere options: 16 answers Yes to All in any dialog, and 256 shows
                            ' a simple progress dialog without file names.
                            copyArgs(1) = 16 Or 256
                            For Each item As Object In shellType.InvokeMember("Items", Reflection.BindingFlags.InvokeMethod, Nothing, source, Nothing)
                                pathName = shellType.InvokeMember("Path", Reflection.BindingFlags.GetProperty, Nothing, item, Nothing)
                                ' For example, with prefixLength 9, "C:\a.cab\x.dll" gives
                                ' "x.dll".
                                relativePath = pathName.Substring(prefixLength, pathName.Length - prefixLength)
                                targetPath = targetDir & relativePath
                                pathName = IO.Path.GetDirectoryName(relativePath)
                                ' lastDir holds the last item's directory, so runs of items in
                                ' one folder skip the lookup. Each folder object is cached in
                                ' folders and opened once.
                                If Not String.Equals(lastDir, pathName, StringComparison.OrdinalIgnoreCase) Then
                                    lastDir = pathName
                                    If String.IsNullOrEmpty(pathName) Then
                                        folder = target
                                    ElseIf Not folders.TryGetValue(lastDir, folder) Then
                                        pathName = targetDir & pathName
                                        ' Subfolders are created on disk before NameSpace opens
                                        ' them, because NameSpace returns Nothing for a folder
                                        ' that does not exist.
                                        If Not IO.Directory.Exists(pathName) Then IO.Directory.CreateDirectory(pathName)
                                        nameSpaceArgs(0) = pathName
                                        folder = shellType.InvokeMember("NameSpace", System.Reflection.BindingFlags.InvokeMethod, Nothing, shell, nameSpaceArgs)
                                        folders.Add(lastDir, folder)
                                    End If
                                End If
                                ' The existing file is deleted first so CopyHere writes a fresh
                                ' copy. File.Delete does not throw when the file is absent.
                                IO.File.Delete(targetPath)
                                copyArgs(0) = item
                                shellType.InvokeMember("CopyHere", Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.IgnoreReturn, Nothing, folder, copyArgs)
                            Next
                            ' Success is judged only by whether exe exists after all copies, so a
                            ' partial extract that includes it still counts.
                            Return IO.File.Exists(exe)
                        End If
                    End If
                End If
            End If
        Catch
        End Try
        Return False
    End Function
    Private Function ExtractWithExpand(cab As String, targetDir As String, exe As String) As Boolean
        Try
            Dim s As New ProcessStartInfo()
            With s
                ' The last character of targetDir, its trailing separator, is dropped; for
                ' example, "C:\out\" becomes "C:\out".
                .Arguments = """" & cab & """ -F:* """ & targetDir.Substring(0, targetDir.Length - 1) & """"
                ' With -F:*, expand extracts every file in the cab into the target folder.
                .FileName = "expand"
                .UseShellExecute = False
                .WindowStyle = ProcessWindowStyle.Hidden
                .ErrorDialog = False
                .CreateNoWindow = True
                Using p As Process = Process.Start(s)
                    ' No timeout is set, so this waits as long as expand runs.
                    p.WaitForExit()
                End Using
                Return IO.File.Exists(exe)
            End With
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Fills library's values before any form is made. A folder given as the first argument is fixed.
    ''' </summary>
    Friend Sub Initialize()
        PackagePath = Application.ExecutablePath
        PackageDir = IO.Path.GetDirectoryName(PackagePath)
        Dim args() As String = Environment.GetCommandLineArgs()
        ' Any first argument fixes the folder. Only args(1) is read, and later arguments are
        ' ignored.
        UnpackDirFixed = args.Length > 1
        UnpackDir = If(UnpackDirFixed, args(1), PackageDir)
        ' "D:\apps" becomes "D:\apps\". The extract helpers join paths by plain concatenation and
        ' rely on this trailing separator.
        If Not UnpackDir.EndsWith("\") Then UnpackDir &= "\"
        ' 2 when the user is in the Administrators role, otherwise 1.
        ElevationLevel = If(New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent()).IsInRole(Security.Principal.WindowsBuiltInRole.Administrator), 2, 1)
        Using g As Drawing.Graphics = Drawing.Graphics.FromHwnd(IntPtr.Zero)
            ' 96 DPI is the 100% baseline, so 120 DPI gives 1.25.
            ScaleX = g.DpiX / 96
            ScaleY = g.DpiY / 96
        End Using
        ' The dialogs are laid out for the message box font at Windows' 9 points; Mono's 11 would
        ' leave the unpack button's text out.
        DialogFont = New Drawing.Font(Drawing.SystemFonts.MessageBoxFont.FontFamily, 9)
        ' The icons are kept, not disposed, so that their handles stay valid.
        Dim i As Drawing.Icon = Drawing.Icon.ExtractAssociatedIcon(PackagePath)
        LargeIcon = i.Handle
        ' A second icon is made from the same one at the system's small-icon size for the
        ' WM_SETICON small slot.
        SmallIcon = New Drawing.Icon(i, SystemInformation.SmallIconSize).Handle
        ArrowCursor = Cursors.Arrow.Handle
    End Sub
    ''' <summary>
    ''' Shows the dialog and, on OK, unpacks the cab resource into targetDir and starts the
    ''' executable there.
    ''' </summary>
    Friend Sub Unpack()
        ' Any result other than OK returns before a file is written, so cabPath stays Nothing.
        Using f As New dialog
            If f.ShowDialog() <> DialogResult.OK Then Return
        End Using
        ' GetFullPath keeps the trailing separator, and gives the form that started tools take.
        targetDir = IO.Path.GetFullPath(UnpackDir)
        Dim exe As String = targetDir & "Ixratec Places.exe"
        ' A random name in the temp folder keeps the cab apart from other files there.
        cabPath = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".cab")
        ' If the resource "payload.cab" is absent, r is Nothing and CopyTo throws. Main then
        ' reports the exception.
        Using r As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("payload.cab"), w As IO.Stream = IO.File.Create(cabPath)
            r.CopyTo(w)
        End Using
        ' OrElse runs expand only when the shell route returned False. If both fail, the
        ' IOException reaches Main's critical report.
        If Not (ExtractWithShell(cabPath, targetDir, exe) OrElse ExtractWithExpand(cabPath, targetDir, exe)) Then Throw New IO.IOException("Unpacking into " & targetDir & " has failed.")
        ' Runs after extraction and before launch.
        SetMediumIntegrity()
        Dim s As New ProcessStartInfo(exe)
        s.WorkingDirectory = targetDir
        ' The Using disposes only the Process object; the started program keeps running.
        Using Process.Start(s)
        End Using
    End Sub
    Friend Sub DeleteCab()
        ' The existence check skips Delete when extraction never began or the file is already
        ' gone.
        If cabPath IsNot Nothing AndAlso IO.File.Exists(cabPath) Then IO.File.Delete(cabPath)
    End Sub
    <STAThread>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, Flags:=Security.Permissions.SecurityPermissionFlag.ControlAppDomain)>
    Friend Sub Main()
        ' Registered first so that a failure in any later setup step is still reported.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' With ThrowException, exceptions on the UI thread are not handled by Application; they
        ' reach UnhandledException and so OnUnhandledException. Mono raises them as ThreadException
        ' instead, so OnThreadException reports them there.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException, False)
        AddHandler Application.ThreadException, AddressOf OnThreadException
        ' The outer Catch reports failures from Initialize and Unpack; the inner Finally deletes
        ' the cab on both the success and failure paths.
        Try
            Try
                Initialize()
                Unpack()
            Finally
                ' DeleteCab runs before ReportCriticalError, so it still runs even if reporting ends
                ' the process.
                DeleteCab()
            End Try
        Catch ex As Exception
            ReportCriticalError(ex)
        End Try
    End Sub
End Module
