Namespace Controls
''' <summary>
''' A 2-pixel etched line.
''' </summary>
Friend Class LineSeparator
    Inherits Label
    Public Sub New()
        AutoSize = False
        BorderStyle = BorderStyle.Fixed3D
    End Sub
End Class
''' <summary>
''' The coloured header band and its text.
''' </summary>
Friend Class HeaderLabel
    Inherits Label
    Public Sub New()
        AutoSize = False
        TextAlign = Drawing.ContentAlignment.MiddleLeft
        Padding = ScaledPadding(12, 0, 48, 0)
        Font = New Drawing.Font(DialogFont, Drawing.FontStyle.Bold)
    End Sub
End Class
''' <summary>
''' The header with the program's icon at its right end.
''' </summary>
Friend Class HeaderLabelIcon
    Inherits HeaderLabel
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If LargeIcon <> IntPtr.Zero Then e.Graphics.DrawIcon(Drawing.Icon.FromHandle(LargeIcon), Width - ScaledSize(44, 0).Width, (Height - 32) \ 2)
    End Sub
End Class
''' <summary>
''' A 32x32 icon beside the licence text.
''' </summary>
Friend Class Icon
    Inherits PictureBox
    Public Sub New()
        SizeMode = PictureBoxSizeMode.Zoom
        Image = Drawing.SystemIcons.Information.ToBitmap()
    End Sub
End Class
''' <summary>
''' The licence link label: it starts with no link, so the dialog's own links don't overlap one.
''' </summary>
Friend Class LinkLabel
    Inherits System.Windows.Forms.LinkLabel
    Public Sub New()
        Links.Clear()
    End Sub
End Class
''' <summary>
''' The button bar at the bottom of a dialog, with a line along its top.
''' </summary>
Friend Class ActionsList
    Inherits Panel
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.DrawLine(Drawing.SystemPens.ControlDark, 0, 0, Width, 0)
    End Sub
End Class
End Namespace
