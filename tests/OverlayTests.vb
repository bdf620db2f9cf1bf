Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>The spotlight's three styles following the pointer.</summary>
Public NotInheritable Class OverlayTests
    ''' <summary>
    ''' A 640 by 480 monitor at the origin, so every point the tests use, (200,150), (400,300) and
    ''' (600,400), lies inside it.
    ''' </summary>
    Private Shared ReadOnly Monitor As New Rectangle(0, 0, 640, 480)

    ''' <summary>
    ''' The pointer is checked against the form's middle using integer division; for example, Left
    ''' 150 and Width 100 give an x of 150 + 50 = 200.
    ''' </summary>
    Private Shared Function Centre(f As Form) As Point
        Return New Point(f.Left + f.Width \ 2, f.Top + f.Height \ 2)
    End Function

    <Theory>
    <InlineData(PointerStyle.Circle, GetType(SolidDotWindow))>
    <InlineData(PointerStyle.Magnify, GetType(MagnifyWindow))>
    Public Sub StyleWindowFollowsThePointer(style As PointerStyle, window As Type)
        ' Forms must be made and read on the one UI thread, and Invoke needs a function, so the
        ' check returns True instead of nothing.
        UiThread.Run(Function() FollowsThePointer(style, window))
    End Sub

    Private Shared Function FollowsThePointer(style As PointerStyle, window As Type) As Boolean
        Using overlay As New SpotlightOverlay()
            overlay.Apply(New AppSettings() With {.Style = style})
            overlay.ShowOn(Monitor, New Point(200, 150))
            ' Single throws unless exactly one visible form of the expected class is open, so a
            ' style that shows no window, or two, fails here.
            Dim shown = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.GetType() Is window AndAlso f.Visible)
            Assert.Equal(New Point(200, 150), Centre(shown))
            overlay.MoveTo(New Point(400, 300))
            Assert.Equal(New Point(400, 300), Centre(shown))
        End Using
        Return True
    End Function

    ''' <summary>The alpha of a pixel of the frame that the stand-in wrote (PAM, RGBA).</summary>
    Private Shared Function Alpha(frame As String, x As Integer, y As Integer) As Integer
        Dim bytes = File.ReadAllBytes(frame)
        Dim header = System.Text.Encoding.ASCII.GetString(bytes, 0, 100)
        Dim width = Integer.Parse(header.Split({"WIDTH "}, StringSplitOptions.None)(1).Split(ChrW(10))(0))
        ' The pixel data starts right after "ENDHDR" and its line feed (7 bytes), at 4 bytes per
        ' pixel with alpha last; for a width of 640, pixel (200,150) is (150 * 640 + 200) * 4 + 3
        ' = 384803 bytes past that point.
        Return bytes(header.IndexOf("ENDHDR" & vbLf) + 7 + (y * width + x) * 4 + 3)
    End Function

    <Fact>
    Public Sub HighlightDimsTheMonitorWithAHoleAtThePointer()
        Dim frame = Path.GetTempFileName()
        ' STUB_FRAME is set before the overlay is created and is cleared in Finally, so later
        ' tests draw no frame even when an assertion fails.
        Environment.SetEnvironmentVariable("STUB_FRAME", frame)
        Try
            UiThread.Run(Function() HoleFollowsThePointer(frame))
        Finally
            Environment.SetEnvironmentVariable("STUB_FRAME", Nothing)
            File.Delete(frame)
        End Try
    End Sub

    Private Shared Function HoleFollowsThePointer(frame As String) As Boolean
        Using overlay As New SpotlightOverlay()
            overlay.Apply(New AppSettings() With {.Style = PointerStyle.Highlight})
            overlay.ShowOn(Monitor, New Point(200, 150))
            ' Opaque black at 55 % gives alpha 140 away from the pointer.
            Assert.Equal(140, Alpha(frame, 600, 400))
            ' Alpha 0 means fully transparent, which is the hole left at the pointer.
            Assert.Equal(0, Alpha(frame, 200, 150))
            overlay.MoveTo(New Point(400, 300))
            ' After the move, the old spot is dimmed again and the hole sits only at the new
            ' position.
            Assert.Equal(140, Alpha(frame, 200, 150))
            Assert.Equal(0, Alpha(frame, 400, 300))
        End Using
        Return True
    End Function
End Class
