Friend Module library
    ''' <summary>
    ''' The screen's horizontal and vertical scale: 1 at 96 dpi.
    ''' </summary>
    Friend DPI As Single = 1, DPS As Single = 1
    Friend sq As Drawing.Font
    ''' <summary>
    ''' BX is the folder to unpack into, BV the package's own file and wd its folder. RI True fixes
    ''' BX; zO above 1 puts the elevation shield on the unpack button.
    ''' </summary>
    Friend BX As String, BV As String, wd As String, RI As Boolean, zO As Integer
    ''' <summary>
    ''' Header colours for unpack again, update, revert and unpack.
    ''' </summary>
    Friend ReadOnly BN As Drawing.Color = Drawing.Color.FromArgb(0, 120, 90), BP As Drawing.Color = Drawing.Color.FromArgb(0, 99, 177),
        BR As Drawing.Color = Drawing.Color.FromArgb(180, 70, 20), BQ As Drawing.Color = Drawing.Color.FromArgb(70, 70, 150)
    Friend ReadOnly meo As New IntPtr(1), imm As New IntPtr(-1)
    Friend qL, qS, cc As IntPtr

    Friend Function gP(x As Integer, y As Integer) As Drawing.Point
        Return New Drawing.Point(CInt(x * DPI), CInt(y * DPS))
    End Function
    Friend Function gP(l As Integer, t As Integer, r As Integer, b As Integer) As Padding
        Return New Padding(CInt(l * DPI), CInt(t * DPS), CInt(r * DPI), CInt(b * DPS))
    End Function
    Friend Function gS(w As Integer, h As Integer) As Drawing.Size
        Return New Drawing.Size(CInt(w * DPI), CInt(h * DPS))
    End Function

    Friend Declare Function SendMessage Lib "user32" (hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    Friend Declare Function PostMessage Lib "user32" (hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
    Friend Declare Function SetCursor Lib "user32" (hCursor As IntPtr) As IntPtr
    Friend Declare Function SetWindowPos Lib "user32" (hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As Integer) As Boolean
    Friend Declare Auto Function GetFileVersionInfoSize Lib "version" (lptstrFilename As String, lpdwHandle As IntPtr) As Integer
    Friend Declare Auto Function GetFileVersionInfo Lib "version" (lptstrFilename As String, dwHandle As Integer, dwLen As Integer, lpData As IntPtr) As Boolean
    Friend Declare Auto Function VerQueryValue Lib "version" (pBlock As IntPtr, lpSubBlock As String, ByRef lplpBuffer As IntPtr, ByRef puLen As IntPtr) As Boolean
End Module
