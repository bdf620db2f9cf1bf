Option Strict On
Option Explicit On
Imports System.IO
Imports System.Threading
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports PointerLimiter.Probe
Imports Xunit

''' <summary>
''' The tests' one UI thread, with its message loop running for the whole test run, as the
''' program has one. Under Mono every WinForms synchronization context posts to the first UI
''' thread, so all forms of the tests live on this one.
''' </summary>
Friend Module UiThread
    Private ReadOnly _control As Control = Start()

    Private Function Start() As Control
        Dim created As Control = Nothing
        Dim ready As New ManualResetEventSlim()
        Dim loopThread As New Thread(
            Sub()
                created = New Control()
                created.CreateControl()
                ready.Set()
                Application.Run()
            End Sub) With {.IsBackground = True}
        loopThread.SetApartmentState(ApartmentState.STA)
        loopThread.Start()
        ready.Wait()
        Return created
    End Function

    Public Function Run(Of T)(f As Func(Of T)) As T
        Return CType(_control.Invoke(f), T)
    End Function
End Module

''' <summary>Shows the probe wizard and drives it by the captions of its buttons as a user would.</summary>
Friend NotInheritable Class Wizard
    Private ReadOnly _form As ProbeForm
    Private ReadOnly _closed As New ManualResetEventSlim()
    Private _lastTitle As String

    Public Sub New()
        _form = UiThread.Run(
            Function()
                Dim form As New ProbeForm()
                AddHandler form.FormClosed, Sub() _closed.Set()
                form.Show()
                Return form
            End Function)
    End Sub

    ''' <summary>Runs f on the UI thread every 50 ms until it gives a text, for at most 20 seconds.</summary>
    Private Function Poll(f As Func(Of String), waitingFor As String) As String
        Dim deadline = DateTime.Now.AddSeconds(20)
        Do
            Dim result = UiThread.Run(f)
            If result IsNot Nothing Then Return result
            If DateTime.Now > deadline Then
                Throw New TimeoutException("waited for " & waitingFor & "; showing " & UiThread.Run(Function() _form.Controls(0).Text))
            End If
            Thread.Sleep(50)
        Loop
    End Function

    ''' <summary>Waits for a new prompt with an enabled button of that caption, clicks it and returns "title, body".</summary>
    Public Function Press(caption As String) As String
        Return Poll(
            Function() As String
                Dim button = _form.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Visible AndAlso b.Enabled AndAlso b.Text = caption)
                If _form.Controls(0).Text = _lastTitle OrElse button Is Nothing Then Return Nothing
                _lastTitle = _form.Controls(0).Text
                Dim shownText = _lastTitle & vbLf & _form.Controls(1).Text
                button.PerformClick()
                Return shownText
            End Function, "a new prompt with """ & caption & """")
    End Function

    ''' <summary>Waits until the prompt's title starts with the given text (and the counter shows the given one).</summary>
    Public Sub WaitFor(titleStart As String, Optional counter As String = Nothing)
        Poll(Function() If(_form.Controls(0).Text.StartsWith(titleStart) AndAlso (counter Is Nothing OrElse _form.Controls(2).Text = counter),
                           String.Empty, Nothing), titleStart)
    End Sub

    ''' <summary>Types into the summary's e-mail and note boxes.</summary>
    Public Sub Fill(contact As String, note As String)
        UiThread.Run(Function()
                         Dim boxes = _form.Controls.OfType(Of TextBox)().ToArray()
                         boxes(1).Text = contact
                         boxes(2).Text = note
                         Return True
                     End Function)
    End Sub

    ''' <summary>Waits for the window to close, then reads and removes the one saved report.</summary>
    Public Function SavedReport(Optional ByRef json As String = Nothing) As Dictionary(Of String, Object)
        Assert.True(_closed.Wait(TimeSpan.FromSeconds(20)), "the wizard did not close")
        Dim file = Directory.GetFiles(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "MellaTec-*.json").Single()
        json = IO.File.ReadAllText(file)
        IO.File.Delete(file)
        Return CType(New JavaScriptSerializer().DeserializeObject(json), Dictionary(Of String, Object))
    End Function
End Class
