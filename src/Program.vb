Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' The start. "--probe" runs the presenter probe wizard; otherwise the spotlight follows the
''' pointer in the style named by the first argument (Circle, Highlight or Magnify; Circle by
''' default) until the process is ended.
''' </summary>
Module Program
    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        If args.Length > 0 AndAlso args(0) = "--probe" Then
            Application.Run(New Probe.ProbeForm())
            Return
        End If

        Dim settings As New AppSettings()
        If args.Length > 0 Then settings.Style = CType([Enum].Parse(GetType(PointerStyle), args(0), True), PointerStyle)
        Dim overlay As New SpotlightOverlay()
        overlay.Apply(settings)
        Dim timer As New Timer() With {.Interval = 15}
        AddHandler timer.Tick,
            Sub()
                Dim p As Point = Cursor.Position
                Dim monitor As Rectangle = Screen.FromPoint(p).Bounds
                If monitor <> overlay.Bounds OrElse Not overlay.Visible Then
                    overlay.ShowOn(monitor, p)
                Else
                    overlay.MoveTo(p)
                End If
            End Sub
        timer.Start()
        Application.Run()
    End Sub
End Module
