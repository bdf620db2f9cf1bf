Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' The Magnify style's lens: a borderless topmost window over the clip rectangle that paints
''' the desktop still 1:1 and, inside the lens circle, the still around the pointer enlarged
''' Zoom times, then the outline. It shares the dot window's still, outline and placement.
''' </summary>
Public NotInheritable Class MagnifyWindow
    Inherits SolidDotWindow

    Public Property Zoom As Double = 2.0

    ''' <summary>Covers clip and centres the lens on pos.</summary>
    Public Overrides Sub Place(pos As Point, clip As Rectangle)
        PlaceWindow(pos, clip)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        DrawShot(g)
        Dim lens = CircleAround(Diameter)
        If Shot IsNot Nothing Then
            Dim side = CSng(Diameter / Zoom)
            Dim source As New RectangleF(Center.X - ShotBounds.X - side / 2, Center.Y - ShotBounds.Y - side / 2, side, side)
            Using circle As New GraphicsPath()
                circle.AddEllipse(lens)
                g.SetClip(circle)
                g.DrawImage(Shot, lens, source, GraphicsUnit.Pixel)
                g.ResetClip()
            End Using
        End If
        DrawOutline(g, lens)
    End Sub
End Class
