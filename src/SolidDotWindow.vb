Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' The Circle style's dot: a small borderless topmost window that takes no focus and does
''' not show in the taskbar. Under the dot it paints the desktop still handed over by SetShot
''' 1:1, so the square window looks like the desktop around the round dot.
''' </summary>
Public Class SolidDotWindow
    Inherits Form

    Private Const WS_EX_TOPMOST As Integer = &H8
    Private Const WS_EX_TOOLWINDOW As Integer = &H80
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000

    ''' <summary>The desktop still (or Nothing) and the monitor rectangle it was taken of.</summary>
    Protected Shot As Bitmap
    Protected ShotBounds As Rectangle
    ''' <summary>The screen point the dot (or lens) is centred on.</summary>
    Protected Center As Point

    Public Property Diameter As Integer = 34
    Public Property FillColor As Color = Color.FromArgb(255, 255, 214, 0)
    ''' <summary>0..100 percent of the fill colour's alpha.</summary>
    Public Property FillOpacity As Integer = 100
    Public Property OutlineColor As Color = Color.Black
    ''' <summary>The outline pen's width; 0 draws no outline.</summary>
    Public Property OutlineWidth As Single = 3.0F

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        TopMost = True
        DoubleBuffered = True
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or WS_EX_TOPMOST Or WS_EX_TOOLWINDOW Or WS_EX_NOACTIVATE
            Return cp
        End Get
    End Property

    ''' <summary>Keeps the new still (Nothing for none) and disposes the previous one.</summary>
    Public Sub SetShot(shot As Bitmap, bounds As Rectangle)
        If Me.Shot IsNot Nothing Then Me.Shot.Dispose()
        Me.Shot = shot
        ShotBounds = bounds
    End Sub

    ''' <summary>Sizes the window to the dot plus its outline, centred on pos and cut to bounds, and shows it.</summary>
    Public Overridable Sub Place(pos As Point, bounds As Rectangle)
        Dim size = Diameter + CInt(Math.Ceiling(OutlineWidth))
        PlaceWindow(pos, Rectangle.Intersect(New Rectangle(pos.X - size \ 2, pos.Y - size \ 2, size, size), bounds))
    End Sub

    Protected Sub PlaceWindow(pos As Point, windowBounds As Rectangle)
        Center = pos
        Bounds = windowBounds
        If Not Visible Then Show()
        Invalidate()
        Update()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        DrawShot(e.Graphics)
        Dim dot = CircleAround(Diameter)
        Using b As New SolidBrush(Color.FromArgb(FillColor.A * FillOpacity \ 100, FillColor))
            e.Graphics.FillEllipse(b, dot)
        End Using
        DrawOutline(e.Graphics, dot)
    End Sub

    ''' <summary>Paints the still 1:1 under the window.</summary>
    Protected Sub DrawShot(g As Graphics)
        If Shot Is Nothing Then Return
        g.DrawImage(Shot, New Rectangle(0, 0, Width, Height),
                    New Rectangle(Left - ShotBounds.X, Top - ShotBounds.Y, Width, Height), GraphicsUnit.Pixel)
    End Sub

    ''' <summary>The circle of the given diameter around Center, in client coordinates.</summary>
    Protected Function CircleAround(d As Integer) As RectangleF
        Return New RectangleF(Center.X - Left - d / 2.0F, Center.Y - Top - d / 2.0F, d, d)
    End Function

    Protected Sub DrawOutline(g As Graphics, circle As RectangleF)
        If OutlineWidth <= 0 Then Return
        Using p As New Pen(OutlineColor, OutlineWidth)
            g.DrawEllipse(p, circle)
        End Using
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then SetShot(Nothing, Rectangle.Empty)
        MyBase.Dispose(disposing)
    End Sub
End Class
