Imports System.Runtime.InteropServices, System.Threading, System.Diagnostics, System.Threading.Thread, BravoMex.library
Friend Module AP
    ''' <summary>
    ''' Used in every dialog title and message, and in the suggested report file name.
    ''' </summary>
    Private Const eee As String = "Ixratec Places Unpack Frontend"
    Private Const ff_n As Byte = 0, ff_e As Byte = 1, ff_s As Byte = 2, ff_p As Byte = 128, ff_r As Byte = 128
    Private uf As Byte, d As Integer
    Private B2 As String, pth As String
    ''' <summary>
    ''' Fatal path: asks whether to save a report, then always ends the process through xum.
    ''' </summary>
    Private Sub xu(<[In]> z As Exception)
        xum(z, eee & " experienced critical error and will now terminate." & vbCrLf & vbCrLf & "Save error report?", eee & " Critical Error", MsgBoxStyle.Critical)
    End Sub
    Private Sub xuq(<[In]> z As Exception)
        xum(z, "Save error report?", eee & " Error Report")
    End Sub
    ''' <summary>
    ''' The Finally block always runs xs and exits with the exception's HRESULT, whether the user
    ''' saves, declines or reporting fails.
    ''' </summary>
    Private Sub xum(<[In]> z As Exception, c1 As String, t11 As String, Optional m As MsgBoxStyle = MsgBoxStyle.OkOnly)
        Dim rr As Integer
        Try
            rr = Marshal.GetHRForException(z)
            ' The HRESULT also appears in the title; for example, -2147467259 shows as 0x80004005.
            If MsgBox(c1, m Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.YesNo, t11 & " (0x" & Hex(rr) & ")") = MsgBoxResult.Yes Then
                Try
                    Dim s As String
                    Dim sb As New Text.StringBuilder
                    With sb
                        ' Each section has its own Try, so a failure writes a marker (F0 to F3)
                        ' and the rest of the report is still collected.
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
                                ' Shifting right by 20 turns bytes into MiB; for example,
                                ' 8589934592 >> 20 = 8192.
                                sb.AppendLine((.AvailablePhysicalMemory >> 20).ToString() & "mb " & (.TotalPhysicalMemory >> 20).ToString() & "mb")
                                sb.AppendLine((.AvailableVirtualMemory >> 20).ToString() & "mb " & (.TotalVirtualMemory >> 20).ToString() & "mb")
                            End With
                        Catch
                            .AppendLine("F1")
                        End Try

                        Try
                            .AppendLine((library.ScaleX * 100).ToString() & "%")
                            .AppendLine((library.ScaleY * 100).ToString() & "%")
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
                            ' Walks the whole InnerException chain and writes fields 0 to 9 for
                            ' each exception. A null StackTrace or TargetSite ends the walk and
                            ' leaves F3 after the partial entry.
                            While z IsNot Nothing
                                .AppendLine("0:" & z.Message)
                                .AppendLine("1:" & z.GetType().ToString())
                                .AppendLine("2:" & z.StackTrace.ToString())
                                With z.TargetSite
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
                                z = z.InnerException
                            End While
                        Catch
                            .AppendLine("F3")
                        End Try

                        If .Length = 0 Then Throw New ArgumentNullException()
                        s = .ToString()
                    End With

                    Try
                        Using s1 As New SaveFileDialog()
                            s1.AutoUpgradeEnabled = True
                            s1.AddExtension = True
                            s1.CreatePrompt = False
                            s1.OverwritePrompt = True
                            s1.Filter = "Error report|*.txt"
                            ' Ticks make each suggested file name distinct, so repeated crashes
                            ' don't offer the same name.
                            s1.FileName = eee & " error report (" & DateTime.Now.Ticks.ToString() & ").txt"
                            s1.Title = "Save " & eee & " Error Report"
                            If s1.ShowDialog() = DialogResult.OK Then
                                IO.File.WriteAllText(s1.FileName, s)
                            Else
                                MsgBox("Saving " & eee & " error report has been canceled.", , "Saving " & eee & " Error Report Canceled")
                            End If
                        End Using
                    Catch
                        If MsgBox("Saving " & eee & " error report has failed." & vbCrLf & vbCrLf & "Try copying error report to the clipboard?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, "Saving " & eee & " Error Report Failure") = MsgBoxResult.Yes Then
                            Try
                                With New DataObject()
                                    .SetText(s, TextDataFormat.UnicodeText)
                                    ' True keeps the text on the clipboard after the process
                                    ' exits, which it does right away. The copy is tried up to 10
                                    ' times, 100 ms apart.
                                    Clipboard.SetDataObject(s, True, 10, 100)
                                End With
                            Catch
                                MsgBox("Copying " & eee & " error report to the clipboard has failed.", MsgBoxStyle.Critical, "Copying " & eee & " Error Report Failure")
                            End Try
                        End If
                    End Try
                Catch
                    MsgBox("Generating " & eee & " error report has failed.", MsgBoxStyle.Critical, "Generating " & eee & " Error Report Failure")
                End Try
            End If
        Finally
            xs()
            Environment.Exit(rr)
        End Try
    End Sub
    Private Sub xi(ex As Exception)
        ' Only the first exception to arrive reports and exits. Later ones, on any thread, block
        ' forever so they can't show a second dialog or race the exit.
        If Interlocked.Exchange(d, 1) = 0 Then
            ' The report's save dialog and clipboard need an STA thread, which a worker or pool
            ' thread is not, so its exception is reported on a new STA thread. Mono needs none, and
            ' there Exit can't end the process from another thread while this one waits here.
            If CurrentThread.GetApartmentState() = Threading.ApartmentState.STA OrElse Type.GetType("Mono.Runtime") IsNot Nothing Then
                xu(ex)
            Else
                Dim t As New Thread(Sub() xu(ex))
                t.SetApartmentState(Threading.ApartmentState.STA)
                t.Start()
                t.Join()
            End If
        Else
            Sleep(-1)
        End If
    End Sub
    Private Sub WM(s As Object, e As UnhandledExceptionEventArgs)
        xi(e.ExceptionObject)
    End Sub
    Private Sub WE(s As Object, e As Threading.ThreadExceptionEventArgs)
        xi(e.Exception)
    End Sub
    ''' <summary>
    ''' Sets pth to medium integrity with icacls. It waits at most 5 seconds and ignores any
    ''' failure.
    ''' </summary>
    Private Sub AQ()
        Try
            Dim s As New ProcessStartInfo()
            s.UseShellExecute = False
            s.WorkingDirectory = PackageDir
            s.FileName = "icacls"
            s.CreateNoWindow = True
            s.RedirectStandardOutput = True
            ' The path is quoted so spaces survive as one argument.
            s.Arguments = """" & pth & """ /setintegritylevel M"
            Using p As Process = Process.Start(s)
                p.WaitForExit(5000)
            End Using
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Extracts through the Windows shell. Returns False on any exception, including when
    ''' Shell.Application isn't registered (GetTypeFromProgID throws because of True).
    ''' </summary>
    Private Function ds(Fl As String, pth As String, A0 As String) As Boolean
        Try
            Dim d As New Dictionary(Of String, Object)(16), f As Object, ft As Object, pt As Object
            Dim os As String = "", sx As String, sp As String, ps As String
            Dim Ot() As Object = New Object(0) {}, j_() As Object = New Object(1) {}, sl As Type, ml As Object, i As Integer
            sl = Type.GetTypeFromProgID("Shell.Application", True)
            If sl IsNot Nothing Then
                ml = Activator.CreateInstance(sl)
                If ml IsNot Nothing Then
                    Ot(0) = Fl
                    pt = sl.InvokeMember("NameSpace", System.Reflection.BindingFlags.InvokeMethod, Nothing, ml, Ot)
                    If pt IsNot Nothing Then
                        Ot(0) = pth
                        ft = sl.InvokeMember("NameSpace", System.Reflection.BindingFlags.InvokeMethod, Nothing, ml, Ot)
                        If ft IsNot Nothing Then
                            f = ft
                            ' Item paths start with Fl plus a separator. For Fl "C:\a.cab" (8
                            ' chars), "C:\a.cab\sub\x.dll" gives sx "sub\x.dll". So pth must end
                            ' with a separator.
                            i = Fl.Length + 1
                            ' The same option flags are used for every CopyHere call; only slot 0
                            ' changes per item.
                            j_(1) = 16 Or 256
                            For Each oex As Object In CType(sl.InvokeMember("Items", Reflection.BindingFlags.InvokeMethod, Nothing, pt, Nothing), IEnumerable)
                                ps = CType(sl.InvokeMember("Path", Reflection.BindingFlags.GetProperty, Nothing, oex, Nothing), String)
                                sx = ps.Substring(i, ps.Length - i)
                                sp = pth & sx
                                ps = IO.Path.GetDirectoryName(sx)
                                ' os holds the last item's directory, so runs of items in one
                                ' folder skip the lookup. Each folder object is cached in d and
                                ' opened once.
                                If Not String.Equals(os, ps, StringComparison.OrdinalIgnoreCase) Then
                                    os = ps
                                    ' An empty directory means the item goes straight into the
                                    ' target root.
                                    If String.IsNullOrEmpty(ps) Then
                                        f = ft
                                    ElseIf Not d.TryGetValue(os, f) Then
                                        ps = pth & ps
                                        If Not IO.Directory.Exists(ps) Then IO.Directory.CreateDirectory(ps)
                                        Ot(0) = ps
                                        f = sl.InvokeMember("NameSpace", System.Reflection.BindingFlags.InvokeMethod, Nothing, ml, Ot)
                                        d.Add(os, f)
                                    End If
                                End If
                                ' Any existing target file is removed first; File.Delete does
                                ' nothing when it is absent.
                                IO.File.Delete(sp)
                                j_(0) = oex
                                sl.InvokeMember("CopyHere", Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.IgnoreReturn, Nothing, f, j_)
                            Next
                            Return IO.File.Exists(A0)
                        End If
                    End If
                End If
            End If
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Extracts with the system expand tool, waiting with no timeout. Any exception returns False.
    ''' </summary>
    Private Function dc(Fl As String, pth As String, A0 As String) As Boolean
        Try
            Dim s As New ProcessStartInfo()
            With s
                ' The last character of pth, its trailing separator, is dropped; for example,
                ' "C:\out\" becomes "C:\out".
                .Arguments = """" & Fl & """ -F:* """ & pth.Substring(0, pth.Length - 1) & """"
                .FileName = "expand"
                .UseShellExecute = False
                .WindowStyle = ProcessWindowStyle.Hidden
                .ErrorDialog = False
                .CreateNoWindow = True
                Using p As Process = Process.Start(s)
                    p.WaitForExit()
                End Using
                Return IO.File.Exists(A0)
            End With
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Fills library's values before any form is made. A folder given as the first argument is fixed.
    ''' </summary>
    Friend Sub iV()
        PackagePath = Application.ExecutablePath
        PackageDir = IO.Path.GetDirectoryName(PackagePath)
        Dim a() As String = Environment.GetCommandLineArgs()
        UnpackDirFixed = a.Length > 1
        UnpackDir = If(UnpackDirFixed, a(1), PackageDir)
        If Not UnpackDir.EndsWith("\") Then UnpackDir &= "\"
        ElevationLevel = If(New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent()).IsInRole(Security.Principal.WindowsBuiltInRole.Administrator), 2, 1)
        Using g As Drawing.Graphics = Drawing.Graphics.FromHwnd(IntPtr.Zero)
            ScaleX = g.DpiX / 96
            ScaleY = g.DpiY / 96
        End Using
        ' The dialogs are laid out for the message box font at Windows' 9 points; Mono's 11 would
        ' leave the unpack button's text out.
        DialogFont = New Drawing.Font(Drawing.SystemFonts.MessageBoxFont.FontFamily, 9)
        ' The icons are kept, not disposed, so that their handles stay valid.
        Dim i As Drawing.Icon = Drawing.Icon.ExtractAssociatedIcon(PackagePath)
        LargeIcon = i.Handle
        SmallIcon = New Drawing.Icon(i, SystemInformation.SmallIconSize).Handle
        ArrowCursor = Cursors.Arrow.Handle
    End Sub
    ''' <summary>
    ''' Shows the dialog and, on OK, unpacks the cab resource into pth and starts the executable there.
    ''' </summary>
    Friend Sub pp()
        Using f As New dialog
            If f.ShowDialog() <> DialogResult.OK Then Return
        End Using
        ' GetFullPath keeps the trailing separator, and gives the form that started tools take.
        pth = IO.Path.GetFullPath(UnpackDir)
        Dim A0 As String = pth & "Ixratec Places.exe"
        B2 = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".cab")
        Using r As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("payload.cab"), w As IO.Stream = IO.File.Create(B2)
            r.CopyTo(w)
        End Using
        If Not (ds(B2, pth, A0) OrElse dc(B2, pth, A0)) Then Throw New IO.IOException("Unpacking into " & pth & " has failed.")
        AQ()
        Dim s As New ProcessStartInfo(A0)
        s.WorkingDirectory = pth
        Using Process.Start(s)
        End Using
    End Sub
    Friend Sub xs()
        If B2 IsNot Nothing AndAlso IO.File.Exists(B2) Then IO.File.Delete(B2)
    End Sub
    <STAThread>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, Flags:=Security.Permissions.SecurityPermissionFlag.ControlAppDomain)>
    Friend Sub Main()
        ' Registered before anything else, so failures during startup still reach the report.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf WM
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' With ThrowException, exceptions on the UI thread are not handled by Application; they
        ' reach UnhandledException and so WM. Mono raises them as ThreadException instead, so WE
        ' reports them there.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException, False)
        AddHandler Application.ThreadException, AddressOf WE
        Try
            Try
                iV()
                pp()
            Finally
                ' xs runs before xu, so it still runs even if reporting ends the process.
                xs()
            End Try
        Catch ex As Exception
            xu(ex)
        End Try
    End Sub
End Module
