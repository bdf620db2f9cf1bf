Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' A per-pixel-alpha Win32 layered window that never takes focus or input. Its canvas is a
''' 32-bit top-down DIB section of premultiplied BGRA pixels selected into a memory DC, put on
''' screen by UpdateLayeredWindow.
''' </summary>
Public NotInheritable Class LayeredWindow
    Inherits NativeWindow
    Implements IDisposable

    Private Const WS_POPUP As Integer = &H80000000
    Private Const WS_EX_TOPMOST As Integer = &H8
    Private Const WS_EX_TRANSPARENT As Integer = &H20
    Private Const WS_EX_TOOLWINDOW As Integer = &H80
    Private Const WS_EX_LAYERED As Integer = &H80000
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOWNOACTIVATE As Integer = 4
    Private Const ULW_ALPHA As Integer = 2
    ''' <summary>BLENDFUNCTION {AC_SRC_OVER, 0, source alpha 255, AC_SRC_ALPHA} as one DWORD.</summary>
    Private Const BLEND_SOURCE_ALPHA As Integer = &H1FF0000

    Private _dc As IntPtr
    Private _dib As IntPtr
    Private _oldBitmap As IntPtr
    Private _bits As IntPtr
    Private _width As Integer
    Private _height As Integer
    Private _pixel As Byte()
    Private _visible As Boolean

    <StructLayout(LayoutKind.Sequential)>
    Private Structure BITMAPINFOHEADER
        Public biSize As Integer
        Public biWidth As Integer
        Public biHeight As Integer
        Public biPlanes As Short
        Public biBitCount As Short
        Public biCompression As Integer
        Public biSizeImage As Integer
        Public biXPelsPerMeter As Integer
        Public biYPelsPerMeter As Integer
        Public biClrUsed As Integer
        Public biClrImportant As Integer
    End Structure

    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function UpdateLayeredWindow(hWnd As IntPtr, hdcDst As IntPtr, ByRef pptDst As Point, ByRef psize As Size,
        hdcSrc As IntPtr, ByRef pptSrc As Point, crKey As Integer, ByRef pblend As Integer, dwFlags As Integer) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function CreateCompatibleDC(hdc As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function CreateDIBSection(hdc As IntPtr, ByRef pbmi As BITMAPINFOHEADER, usage As Integer,
        ByRef ppvBits As IntPtr, hSection As IntPtr, offset As Integer) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function SelectObject(hdc As IntPtr, h As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(h As IntPtr) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function DeleteDC(hdc As IntPtr) As Boolean
    End Function

    Public Sub New()
        CreateHandle(New CreateParams() With {
            .Caption = String.Empty,
            .Style = WS_POPUP,
            .ExStyle = WS_EX_LAYERED Or WS_EX_TRANSPARENT Or WS_EX_TOPMOST Or WS_EX_TOOLWINDOW Or WS_EX_NOACTIVATE})
    End Sub

    ''' <summary>True whilst the window is shown.</summary>
    Public ReadOnly Property Visible As Boolean
        Get
            Return _visible
        End Get
    End Property

    ''' <summary>
    ''' (Re)creates the canvas when its size changes and fills every pixel with the given
    ''' premultiplied BGRA pixel, which FillRect keeps using. False when the DIB cannot be made.
    ''' </summary>
    Public Function PrepareCanvas(width As Integer, height As Integer, pixel As Byte()) As Boolean
        If _dib = IntPtr.Zero OrElse width <> _width OrElse height <> _height Then
            FreeCanvas()
            If _dc = IntPtr.Zero Then _dc = CreateCompatibleDC(IntPtr.Zero)
            Dim header As New BITMAPINFOHEADER With {.biSize = 40, .biWidth = width, .biHeight = -height, .biPlanes = 1, .biBitCount = 32}
            _dib = CreateDIBSection(_dc, header, 0, _bits, IntPtr.Zero, 0)
            If _dib = IntPtr.Zero Then Return False
            _oldBitmap = SelectObject(_dc, _dib)
            _width = width
            _height = height
        End If
        _pixel = pixel
        FillRect(New Rectangle(0, 0, width, height))
        Return True
    End Function

    ''' <summary>Refills a rectangle of the canvas with the pixel of PrepareCanvas.</summary>
    Public Sub FillRect(r As Rectangle)
        r.Intersect(New Rectangle(0, 0, _width, _height))
        If r.IsEmpty Then Return
        Dim row(r.Width * 4 - 1) As Byte
        For i = 0 To row.Length - 1 Step 4
            Array.Copy(_pixel, 0, row, i, 4)
        Next
        For y = r.Top To r.Bottom - 1
            Marshal.Copy(row, 0, IntPtr.Add(_bits, (y * _width + r.X) * 4), row.Length)
        Next
    End Sub

    ''' <summary>Copies a size x size tile of BGRA pixels to (x, y) of the canvas.</summary>
    Public Sub BlitTile(pixels As Byte(), size As Integer, x As Integer, y As Integer)
        Dim r = Rectangle.Intersect(New Rectangle(x, y, size, size), New Rectangle(0, 0, _width, _height))
        If r.IsEmpty Then Return
        For row = r.Top To r.Bottom - 1
            Marshal.Copy(pixels, ((row - y) * size + r.X - x) * 4, IntPtr.Add(_bits, (row * _width + r.X) * 4), r.Width * 4)
        Next
    End Sub

    ''' <summary>Puts the canvas, from source on, at bounds and shows the window without activating it.</summary>
    Public Sub Present(bounds As Rectangle, source As Point)
        UpdateLayeredWindow(Handle, IntPtr.Zero, bounds.Location, bounds.Size, _dc, source, 0, BLEND_SOURCE_ALPHA, ULW_ALPHA)
        ShowWindow(Handle, SW_SHOWNOACTIVATE)
        _visible = True
    End Sub

    Public Sub Hide()
        ShowWindow(Handle, SW_HIDE)
        _visible = False
    End Sub

    Private Sub FreeCanvas()
        If _dib = IntPtr.Zero Then Return
        SelectObject(_dc, _oldBitmap)
        DeleteObject(_dib)
        _dib = IntPtr.Zero
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        FreeCanvas()
        If _dc <> IntPtr.Zero Then DeleteDC(_dc)
        _dc = IntPtr.Zero
        DestroyHandle()
    End Sub
End Class
