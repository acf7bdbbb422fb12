Friend Module library
    ''' <summary>
    ''' The screen's horizontal and vertical scale: 1 at 96 dpi.
    ''' </summary>
    Friend ScaleX As Single = 1, ScaleY As Single = 1
    Friend DialogFont As Drawing.Font
    ''' <summary>
    ''' UnpackDir is the folder to unpack into, PackagePath the package's own file and PackageDir
    ''' its folder. UnpackDirFixed True fixes UnpackDir; ElevationLevel above 1 puts the elevation
    ''' shield on the unpack button.
    ''' </summary>
    Friend UnpackDir As String, PackagePath As String, PackageDir As String, UnpackDirFixed As Boolean,
        ElevationLevel As Integer
    ''' <summary>
    ''' Header colours for unpack again, update, revert and unpack.
    ''' </summary>
    Friend ReadOnly UnpackAgainColor As Drawing.Color = Drawing.Color.FromArgb(0, 120, 90),
        UpdateColor As Drawing.Color = Drawing.Color.FromArgb(0, 99, 177),
        RevertColor As Drawing.Color = Drawing.Color.FromArgb(180, 70, 20),
        UnpackColor As Drawing.Color = Drawing.Color.FromArgb(70, 70, 150)
    Friend ReadOnly IntPtrOne As New IntPtr(1), HwndTopmost As New IntPtr(-1)
    Friend LargeIcon, SmallIcon, ArrowCursor As IntPtr

    Friend Function ScaledPoint(x As Integer, y As Integer) As Drawing.Point
        Return New Drawing.Point(CInt(x * ScaleX), CInt(y * ScaleY))
    End Function
    Friend Function ScaledPadding(l As Integer, t As Integer, r As Integer, b As Integer) As Padding
        Return New Padding(CInt(l * ScaleX), CInt(t * ScaleY), CInt(r * ScaleX), CInt(b * ScaleY))
    End Function
    Friend Function ScaledSize(w As Integer, h As Integer) As Drawing.Size
        Return New Drawing.Size(CInt(w * ScaleX), CInt(h * ScaleY))
    End Function

    Friend Declare Function SendMessage Lib "user32" (hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    Friend Declare Function PostMessage Lib "user32" (hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
    Friend Declare Function SetCursor Lib "user32" (hCursor As IntPtr) As IntPtr
    Friend Declare Function SetWindowPos Lib "user32" (hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As Integer) As Boolean
    Friend Declare Auto Function GetFileVersionInfoSize Lib "version" (lptstrFilename As String, lpdwHandle As IntPtr) As Integer
    Friend Declare Auto Function GetFileVersionInfo Lib "version" (lptstrFilename As String, dwHandle As Integer, dwLen As Integer, lpData As IntPtr) As Boolean
    Friend Declare Auto Function VerQueryValue Lib "version" (pBlock As IntPtr, lpSubBlock As String, ByRef lplpBuffer As IntPtr, ByRef puLen As IntPtr) As Boolean
End Module
