Imports BravoMex.library
Imports System.Windows.Forms
Namespace Controls
Class Form
    Inherits System.Windows.Forms.Form
    Friend windowHandle As IntPtr
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Setting both limits to the loaded size fixes the window at that size.
        Dim loadedSize As Drawing.Size = Size
        MaximumSize = loadedSize
        MinimumSize = loadedSize
    End Sub
    Protected Overrides Sub CreateHandle()
        MyBase.CreateHandle()
        ' Icons can only be sent once the handle exists. windowHandle is kept for the SetWindowPos
        ' call in OnActivated.
        windowHandle = Handle
        SendMessage(windowHandle, &H80, IntPtrOne, LargeIcon) 'WM_SETICON
        SendMessage(windowHandle, &H80, Nothing, SmallIcon)
    End Sub
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            ' Not passed to the base, so ArrowCursor stays the cursor everywhere over the window.
            Case &H20 'WM_SETCURSOR
                SetCursor(ArrowCursor)
                Return
        End Select
        MyBase.WndProc(m)
    End Sub
    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        SetWindowPos(windowHandle, HwndTopmost, 0, 0, 0, 0, 19)
    End Sub
End Class
Friend NotInheritable Class Button
    Inherits System.Windows.Forms.Button
    Private shieldRequested As Boolean, windowHandle As IntPtr
    Private Sub PostShield()
        PostMessage(windowHandle, &H160C, Nothing, IntPtrOne)
    End Sub
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        windowHandle = Handle
        If shieldRequested Then PostShield()
    End Sub
    Public Sub New()
        FlatStyle = FlatStyle.System
    End Sub
    ''' <summary>
    ''' May be called before the handle exists. shieldRequested remembers the request, and
    ''' OnHandleCreated posts it later.
    ''' </summary>
    Friend Sub ShowShield()
        shieldRequested = True
        If IntPtr.Zero <> windowHandle Then PostShield()
    End Sub
End Class
End Namespace
