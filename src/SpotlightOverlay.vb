Option Strict On
Option Explicit On
Imports System.Drawing

''' <summary>
''' Spotlight that follows the pointer. It is a visual aid only and never restricts the
''' pointer. It has three styles:
'''
'''  * Circle — the plain dot (SolidDotWindow).
'''  * Highlight — a dimmed screen: a LayeredWindow covering the monitor, filled with the
'''    highlight colour at its alpha times the chosen opacity, with a circular hole cut
'''    around the pointer. The softness setting feathers the edge of the hole outwards.
'''    The hole slides with the pointer; the full dim canvas is only repainted when the
'''    monitor size, tile size, colour or opacity changes.
'''  * Magnify — a zoom lens (MagnifyWindow) that paints a zoomed crop of a desktop
'''    screenshot taken when the style is (re)started.
''' </summary>
Public NotInheritable Class SpotlightOverlay
    Implements IDisposable

    Private _dot As SolidDotWindow
    Private _ring As LayeredWindow
    Private _mag As MagnifyWindow

    Private _ringPixels As Byte()
    Private _ringSize As Integer
    Private _ringDirty As Boolean = True
    Private _dimCanvasKey As String      ' "WxH|size|colour|opacity" painted on _ring
    Private _lastHole As Rectangle = Rectangle.Empty

    Private _bounds As Rectangle
    Private _pos As Point
    Private _visible As Boolean
    ''' <summary>
    ''' Starts as a value outside the enum so the first Draw after construction counts as a
    ''' style change and takes a fresh screenshot.
    ''' </summary>
    Private _shownStyle As PointerStyle = CType(-1, PointerStyle)   ' style physically shown
    Private _style As PointerStyle = PointerStyle.Circle

    Public Property Style As PointerStyle
        Get
            Return _style
        End Get
        Set(value As PointerStyle)
            _style = value
        End Set
    End Property

    Private _dotDiameter As Integer = 34
    Private _dotColor As Color = Color.FromArgb(255, 255, 214, 0)
    Private _dotOpacity As Integer = 100
    Private _outlineColor As Color = Color.Black
    Private _outlineWidth As Single = 3.0F

    Public Property DotDiameter As Integer
        Get
            Return _dotDiameter
        End Get
        Set(value As Integer)
            ' Floor of 6 px. PlaceDot also enforces its own floor of 4.
            _dotDiameter = Math.Max(6, value)
        End Set
    End Property

    Public Property DotColor As Color
        Get
            Return _dotColor
        End Get
        Set(value As Color)
            _dotColor = value
        End Set
    End Property

    Public Property DotOpacity As Integer
        Get
            Return _dotOpacity
        End Get
        Set(value As Integer)
            _dotOpacity = Math.Max(0, Math.Min(100, value))
        End Set
    End Property

    Public Property OutlineColor As Color
        Get
            Return _outlineColor
        End Get
        Set(value As Color)
            _outlineColor = value
        End Set
    End Property

    Public Property OutlineWidth As Single
        Get
            Return _outlineWidth
        End Get
        Set(value As Single)
            _outlineWidth = Math.Max(0, value)
        End Set
    End Property

    Private _highlightDiameter As Integer = 220
    Public Property HighlightDiameter As Integer
        Get
            Return _highlightDiameter
        End Get
        Set(value As Integer)
            _highlightDiameter = Math.Max(20, value)
            ' Marks the hole tile stale. The next PlaceHighlight rebuilds it, and that forces
            ' a full canvas repaint.
            _ringDirty = True
        End Set
    End Property

    Private _highlightSoftness As Integer = 12
    Public Property HighlightSoftness As Integer
        Get
            Return _highlightSoftness
        End Get
        Set(value As Integer)
            _highlightSoftness = Math.Max(0, Math.Min(200, value))
            _ringDirty = True
        End Set
    End Property

    Private _highlightColor As Color = Color.Black
    Public Property HighlightColor As Color
        Get
            Return _highlightColor
        End Get
        Set(value As Color)
            _highlightColor = value
            _ringDirty = True
        End Set
    End Property

    Private _highlightOpacity As Integer = 55
    Public Property HighlightOpacity As Integer
        Get
            Return _highlightOpacity
        End Get
        Set(value As Integer)
            _highlightOpacity = Math.Max(0, Math.Min(100, value))
            _ringDirty = True
        End Set
    End Property

    Public Property MagnifyDiameter As Integer = 260

    Public Property MagnifyZoom As Double = 2.0

    Public Property MagnifyOutlineColor As Color = Color.Black

    Public Property MagnifyOutlineWidth As Single = 3.0F

    ''' <summary>Push every relevant setting from the live settings object in one go.</summary>
    Public Sub Apply(s As AppSettings)
        ' Nothing keeps every current setting unchanged.
        If s Is Nothing Then Return
        Style = s.Style
        DotDiameter = s.CircleDiameter
        DotColor = s.CircleFill
        DotOpacity = s.CircleFillOpacity
        OutlineColor = s.CircleOutline
        OutlineWidth = s.CircleOutlineWidth
        HighlightDiameter = s.HighlightDiameter
        HighlightSoftness = s.HighlightEdgeSoftness
        HighlightColor = s.HighlightDim
        HighlightOpacity = s.HighlightDimOpacity
        ' Enforces the same 40 px lens floor as PlaceMagnify before the value is stored.
        MagnifyDiameter = Math.Max(40, s.MagnifyDiameter)
        ' Zoom never drops below 1.1.
        MagnifyZoom = Math.Max(1.1, s.MagnifyZoom)
        MagnifyOutlineColor = s.MagnifyOutline
        MagnifyOutlineWidth = s.MagnifyOutlineWidth
    End Sub

    ''' <summary>True whilst an overlay surface is on screen.</summary>
    Public ReadOnly Property Visible As Boolean
        Get
            Return _visible
        End Get
    End Property

    ''' <summary>Monitor rectangle on which the overlay is currently drawn.</summary>
    Public ReadOnly Property Bounds As Rectangle
        Get
            Return _bounds
        End Get
    End Property

    ''' <summary>(Re)show the overlay on the given monitor, centred at screenPoint.</summary>
    Public Sub ShowOn(bounds As Rectangle, screenPoint As Point)
        _bounds = bounds
        ' Clamp reads _bounds, so the monitor must be stored before the point is clamped.
        _pos = Clamp(screenPoint)
        _visible = True
        ' Always a restart, so showing again retakes the screenshot.
        Draw(True)
    End Sub

    ''' <summary>Move the spotlight to a new screen point (same monitor). Hot path: cheap when the point is unchanged.</summary>
    Public Sub MoveTo(screenPoint As Point)
        If Not _visible Then Return
        ' A style change made through the Style property only takes effect on the next move.
        ' It then counts as a restart.
        Dim restart = _style <> _shownStyle
        Dim p = Clamp(screenPoint)
        ' Hot path: same clamped point and same style means nothing to redraw.
        If p = _pos AndAlso Not restart Then Return
        _pos = p
        Draw(restart)
    End Sub

    Private Sub Draw(restart As Boolean)
        Select Case _style
            Case PointerStyle.Highlight
                HideDot()
                HideMagnify()
                PlaceHighlight()
            Case PointerStyle.Magnify
                HideDot()
                HideHighlightWindows()
                ' The screenshot is retaken only on a restart. Plain moves reuse the still
                ' from the last restart.
                If restart Then CaptureScreen()
                PlaceMagnify()
            Case Else
                HideHighlightWindows()
                HideMagnify()
                ' The dot also receives a screenshot on restart (see CaptureScreen).
                If restart Then CaptureScreen()
                PlaceDot()
        End Select
        _shownStyle = _style
    End Sub

    Public Sub HideOverlay()
        _visible = False
        ' Resets to the sentinel so the next shown frame is treated as a restart.
        _shownStyle = CType(-1, PointerStyle)
        HideDot()
        HideHighlightWindows()
        HideMagnify()
    End Sub

    Private Sub PlaceDot()
        If _dot Is Nothing Then _dot = New SolidDotWindow()
        _dot.Diameter = Math.Max(4, _dotDiameter)
        _dot.FillColor = _dotColor
        _dot.FillOpacity = _dotOpacity
        _dot.OutlineColor = _outlineColor
        _dot.OutlineWidth = _outlineWidth
        _dot.Place(_pos, _bounds)
    End Sub

    Private Sub HideDot()
        If _dot IsNot Nothing AndAlso _dot.Visible Then _dot.Hide()
    End Sub

    ' ----- Highlight: a dimmed screen + circular hole, one layered window -----------
    Private Sub PlaceHighlight()
        If _ringDirty OrElse _ringPixels Is Nothing Then BuildRing()
        If _ring Is Nothing Then _ring = New LayeredWindow()

        ' A degenerate monitor has nothing to blend against; never dim onto (0,0).
        If _bounds.Width <= 0 OrElse _bounds.Height <= 0 Then Return

        ' Repaint the whole dim canvas only when its size, tile, colour or opacity changed.
        ' The hole tile size is part of the key because a new tile must start from a freshly
        ' dimmed canvas. Example: a 1920x1080 monitor, tile 248, black, 55 % gives
        ' "1920x1080|248|-16777216|55".
        Dim key = String.Format("{0}x{1}|{2}|{3}|{4}", _bounds.Width, _bounds.Height, _ringSize, _highlightColor.ToArgb(), _highlightOpacity)
        If key <> _dimCanvasKey Then
            ' On failure the key is not stored, so the next call tries the full repaint again.
            If Not _ring.PrepareCanvas(_bounds.Width, _bounds.Height, DimPixel()) Then Return
            _dimCanvasKey = key
            ' The old hole coordinates belong to the previous canvas and must not be refilled.
            _lastHole = Rectangle.Empty     ' moving to a freshly-cleared canvas
        End If
        Dim newRect = Centred(_ringSize)
        Dim relNew = New Rectangle(newRect.X - _bounds.X, newRect.Y - _bounds.Y, _ringSize, _ringSize)
        ' Refill the old hole with the dim, then draw the new one — 2 hole-sized ops at most.
        If Not _lastHole.IsEmpty Then _ring.FillRect(_lastHole)
        ' The tile carries its own dim ramp outside the circle, so it overwrites the whole
        ' tile square.
        _ring.BlitTile(_ringPixels, _ringSize, relNew.X, relNew.Y)
        _lastHole = relNew
        _ring.Present(_bounds, Point.Empty)     ' only the hole slides; dim stays FIXED
    End Sub

    ' The uniform dim colour: the highlight colour at its alpha times the opacity,
    ' as premultiplied BGRA.
    Private Function DimPixel() As Byte()
        ' Example: opaque black at 55 % gives a = 0.55, which makes the pixel {0, 0, 0, 140}.
        Dim a As Double = _highlightColor.A / 255.0 * (_highlightOpacity / 100.0)  ' 0..1
        If a < 0 Then a = 0
        If a > 1 Then a = 1
        ' Premultiplied BGRA.
        Return New Byte() {ToByte(_highlightColor.B * a), ToByte(_highlightColor.G * a), ToByte(_highlightColor.R * a), ToByte(a * 255.0)}
    End Function

    Private Sub HideHighlightWindows()
        If _ring IsNot Nothing AndAlso _ring.Visible Then _ring.Hide()
    End Sub

    ''' <summary>
    ''' Pre-rasterise ONE hole tile, premultiplied BGRA: transparent inside the circle,
    ''' ramping up to the full dim over the softness width outside it. With softness 0
    ''' the edge is a ~1 px antialiased step. Sampled at the pixel centre.
    ''' </summary>
    Private Sub BuildRing()
        Dim diameter As Integer = Math.Max(20, _highlightDiameter)     ' hole diameter
        Dim soft As Integer = _highlightSoftness
        ' Example: diameter 220 and softness 12 give 220 + 24 + 4 = a 248 px square tile.
        Dim size = diameter + 2 * soft + 4                  ' hole + softness ramp on both sides + margin, square tile
        Dim px(size * size * 4 - 1) As Byte
        Dim cx As Double = size / 2.0, cy As Double = size / 2.0
        Dim outerR As Double = diameter / 2.0

        ' Dim amount from the distance past the circle's edge.
        Dim edgeAlpha As Double = _highlightColor.A / 255.0 * (_highlightOpacity / 100.0)
        For y = 0 To size - 1
            For x = 0 To size - 1
                ' The + 0.5 samples the pixel centre, so the circle is symmetric about the
                ' tile centre.
                Dim dx = x + 0.5 - cx, dy = y + 0.5 - cy
                Dim dist = Math.Sqrt(dx * dx + dy * dy)
                Dim amount As Double
                If soft <= 0 Then
                    ' No softness: one fine antialiased step across the edge.
                    amount = Saturate(dist - outerR + 0.5)
                Else
                    ' Example with softness 12: a pixel 6 px outside the circle's edge gets
                    ' amount 0.5, half the dim.
                    amount = Saturate((dist - outerR) / soft)       ' ramps 0 at outerR -> 1 at outerR+soft
                End If
                Dim a = edgeAlpha * amount
                ' Pixels inside the hole keep their zero bytes, which is fully transparent in
                ' premultiplied BGRA.
                If a <= 0 Then Continue For
                Dim i = (y * size + x) * 4
                px(i) = ToByte(_highlightColor.B * a)       ' premultiplied BGRA
                px(i + 1) = ToByte(_highlightColor.G * a)
                px(i + 2) = ToByte(_highlightColor.R * a)
                px(i + 3) = ToByte(a * 255.0)
            Next
        Next
        _ringPixels = px
        _ringSize = size
        _ringDirty = False
        _dimCanvasKey = Nothing     ' force a full canvas repaint with the new tile
    End Sub

    ' ----- Magnify: a lens over a screenshot ----------------------------------------
    Private Sub CaptureScreen()
        If _mag Is Nothing Then _mag = New MagnifyWindow()
        ' The dot is created here because a non-Magnify style hands the still to the dot.
        If _dot Is Nothing Then _dot = New SolidDotWindow()
        ' The screenshot must never contain our own overlay, so hide every surface
        ' for the short synchronous capture.
        Dim hadOverlay = _dot.Visible OrElse _mag.Visible OrElse (_ring IsNot Nothing AndAlso _ring.Visible)
        HideDot()
        HideHighlightWindows()
        HideMagnify()
        If hadOverlay Then Threading.Thread.Sleep(40)       ' let the DWM retire them
        Dim shot As Bitmap = Nothing
        Try
            ' A zero-sized Bitmap throws, so a degenerate monitor still gets a 1x1 surface.
            ' Premultiplied ARGB matches the layered surfaces.
            shot = New Bitmap(Math.Max(1, _bounds.Width), Math.Max(1, _bounds.Height), Imaging.PixelFormat.Format32bppPArgb)
            Using g = Graphics.FromImage(shot)
                g.CopyFromScreen(_bounds.Location, Point.Empty, _bounds.Size, CopyPixelOperation.SourceCopy)
            End Using
        Catch
            ' A failed capture is discarded, and Nothing is handed on instead of a partial
            ' bitmap.
            If shot IsNot Nothing Then shot.Dispose()
            shot = Nothing
        End Try
        ' Hand the still to the lens for Magnify, otherwise to the dot.
        If _style = PointerStyle.Magnify Then _mag.SetShot(shot, _bounds) Else _dot.SetShot(shot, _bounds)
    End Sub

    Private Sub PlaceMagnify()
        If _mag Is Nothing Then _mag = New MagnifyWindow()
        _mag.Diameter = Math.Max(40, MagnifyDiameter)
        _mag.Zoom = MagnifyZoom
        _mag.OutlineColor = MagnifyOutlineColor
        _mag.OutlineWidth = MagnifyOutlineWidth
        ' The lens square plus 2 px, cut to the monitor so the lens area never extends past
        ' the current monitor.
        Dim clip As Rectangle = Rectangle.Intersect(Centred(_mag.Diameter + 2), _bounds)
        _mag.Place(_pos, clip)
    End Sub

    Private Sub HideMagnify()
        If _mag IsNot Nothing AndAlso _mag.Visible Then _mag.Hide()
    End Sub

    ' ----- shared helpers ------------------------------------------------------------
    Private Function Centred(size As Integer) As Rectangle
        ' Integer halving: for an odd size the extra pixel falls right of and below the
        ' pointer.
        Return New Rectangle(_pos.X - size \ 2, _pos.Y - size \ 2, size, size)
    End Function

    Private Function Clamp(p As Point) As Point
        ' Guard degenerate monitor rectangles so Left/Right (or Top/Bottom) ordering
        ' cannot flip and silently clamp everything to one edge (invisible overlay).
        If _bounds.Width <= 0 OrElse _bounds.Height <= 0 Then Return p
        ' Right and Bottom are exclusive, hence the - 1. On a 1920-wide monitor at X 0 the
        ' point ends up in 0..1919.
        Dim x = Math.Max(_bounds.Left, Math.Min(_bounds.Right - 1, p.X))
        Dim y = Math.Max(_bounds.Top, Math.Min(_bounds.Bottom - 1, p.Y))
        Return New Point(x, y)
    End Function

    Private Shared Function Saturate(v As Double) As Double
        Return If(v < 0, 0.0, If(v > 1, 1.0, v))
    End Function

    Private Shared Function ToByte(v As Double) As Byte
        If v <= 0 Then Return 0
        If v >= 255 Then Return 255
        ' CByte rounds to the nearest value, with ties going to even.
        Return CByte(v)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Errors from any window's Dispose are swallowed. Any Dispose after a failing one is
        ' not reached.
        Try
            If _dot IsNot Nothing Then _dot.Dispose()
            If _ring IsNot Nothing Then _ring.Dispose()
            If _mag IsNot Nothing Then _mag.Dispose()
        Catch
        End Try
        ' References are cleared even when a Dispose threw.
        _dot = Nothing : _ring = Nothing : _mag = Nothing
    End Sub
End Class
