Option Strict On
Option Explicit On
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' The probe wizard through the stand-in of the Windows calls (stubs/win32): a Logitech receiver
''' with a presenter behind it, set up through the stand-in's environment variables.
''' </summary>
Public NotInheritable Class ProbeTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty input file.
    ''' </summary>
    Private ReadOnly _input As String = Path.GetTempFileName()

    Public Sub New()
        ' A desktop of this test's own, where the wizard saves its report.
        Dim desktop = Path.Combine(Path.GetTempPath(), "probe-desktop-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(desktop)
        ' The tests compare the wizard's messages with
        ' Environment.GetFolderPath(DesktopDirectory), so the saved report must land in this
        ' folder.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", desktop)
        Environment.SetEnvironmentVariable("STUB_INPUT", _input)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' These variables belong to the whole process, so one left set would change the receiver,
        ' haptics, input or upload address of the next test.
        For Each name In {"STUB_RECEIVER_PID", "STUB_HAPTICS", "STUB_INPUT", "PROBE_UPLOAD_URL"}
            Environment.SetEnvironmentVariable(name, Nothing)
        Next
        File.Delete(_input)
    End Sub

    Private Shared Function Notes(report As Dictionary(Of String, Object)) As IEnumerable(Of String)
        ' JavaScriptSerializer returns a JSON array as Object(), so it is cast item by item.
        Return CType(report("notes"), Object()).Cast(Of String)()
    End Function

    Private Shared Function Items(report As Dictionary(Of String, Object), key As String) As Dictionary(Of String, Object)()
        Return CType(report(key), Object()).Cast(Of Dictionary(Of String, Object)).ToArray()
    End Function

    ''' <summary>Start, skip the five steps and the buzz, then only save.</summary>
    Private Shared Function SkipThrough(ParamArray afterSteps As String()) As Dictionary(Of String, Object)
        Dim w As New Wizard()
        w.Press("Start")
        ' For example, SkipThrough("Skip") presses Skip six times: five times for the steps and
        ' once for the buzz.
        For Each caption In Enumerable.Repeat("Skip", 5).Concat(afterSteps)
            w.Press(caption)
        Next
        w.Press("Only save the file")
        w.Press("Close")
        Return w.SavedReport()
    End Function

    <Fact>
    Public Sub WholeWizardRecordsTheDeviceTheStepsAndTheBuzz()
        Dim w As New Wizard()
        w.Press("Start")
        ' Step 1 runs its countdown; step 2 gets a press typed by the presenter.
        w.WaitFor("2 of 5")
        ' The presenter's input is fed as text lines, one HID report and one mouse movement, which
        ' the next wait expects as 2 captured messages.
        File.AppendAllText(_input, "hid 11 01 09 00 01 02" & vbLf & "mouse 5 -3 1" & vbLf)
        w.WaitFor("2 of 5", "2 messages captured")
        ' Next keeps step 2, Skip drops steps 3 and 4, Next keeps step 5, and Buzz followed by Yes
        ' records the vibration; this is the skipped pattern checked below.
        w.Press("Next")
        w.Press("Skip")
        w.Press("Skip")
        w.Press("Next")
        w.Press("Buzz")
        w.Press("Yes")
        w.Press("Only save the file")
        ' Press returns the title and body of the prompt shown before its button is clicked, so
        ' the text carrying the saved path is the one closed by "Close".
        Assert.Contains(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), w.Press("Close"))
        Dim report = w.SavedReport()

        Dim collections = Items(report, "collections")
        Assert.Equal(5, collections.Length)
        Assert.Contains(collections, Function(c) CStr(c("usagePage")) = "0xFF00" AndAlso CInt(c("usage")) = 2 AndAlso CStr(c("pid")) = "0xC53E")
        ' Enumeration must list only collections with vendor ID 0x46D.
        Assert.True(New SpotlightHook().EnumerateCollections(False).All(Function(c) c.VendorId = &H46D AndAlso c.Name.Contains("VID_046D")))
        Assert.Equal({"0x0001", "0x0003", "0x1A00"}, Items(report, "features").Select(Function(f) CStr(f("code"))))
        Assert.Equal({"entity", "raw"}, Items(report, "devices")(1).Keys)
        Assert.StartsWith("11 01 02 1D 01 42 4F 54", CStr(Items(report, "devices")(1)("raw")))
        Assert.Contains("haptics: 0x1A00 at index 3", Notes(report))
        Assert.Equal("yes", report("vibrated"))

        Dim steps = Items(report, "steps")
        Assert.Equal({"quiet", "short-press", "hold-still", "hold-move", "release", "vibrate"}, steps.Select(Function(s) CStr(s("name"))))
        Assert.Equal({False, False, True, True, False, False}, steps.Select(Function(s) CBool(s("skipped"))))
        Dim pressed = Items(steps(1), "events")
        ' The six bytes typed come back padded with zeros to 20 bytes.
        Assert.Equal("11 01 09 00 01 02 00 00 00 00 00 00 00 00 00 00 00 00 00 00", pressed(0)("hex"))
        Assert.Equal({"hid", "mouse"}, pressed.Select(Function(e) CStr(e("kind"))))
        Assert.Contains("VID_046D&PID_C53E&MI_01", CStr(pressed(1)("device")))
    End Sub

    <Fact>
    Public Sub UnknownReceiverExtendsTheFilterAndIsStillRead()
        Environment.SetEnvironmentVariable("STUB_RECEIVER_PID", "C548")
        ' The one extra Skip passes over the buzz step.
        Dim report = SkipThrough("Skip")
        Assert.Contains("unknown presenter - device filter extended with VID_046D&PID_C548", Notes(report))
        Assert.Equal(3, Items(report, "features").Length)
        Assert.Equal("unknown", report("vibrated"))
    End Sub

    <Theory>
    <InlineData("19B0", "haptics: 0x19B0 at index 3 (newer generation)", "Next")>
    <InlineData("none", "haptics: neither 0x1A00 nor 0x19B0")>
    Public Sub PresenterWithoutTheKnownHapticsIsNotBuzzed(haptics As String, note As String, ParamArray explanation As String())
        Environment.SetEnvironmentVariable("STUB_HAPTICS", haptics)
        ' The 19B0 case needs one extra Next before saving, while the "none" case needs no extra
        ' press.
        Dim report = SkipThrough(explanation)
        Assert.Contains(note, Notes(report))
        Assert.Equal("n-a", report("vibrated"))
        Assert.DoesNotContain(Items(report, "steps"), Function(s) CStr(s("name")) = "vibrate")
    End Sub

    <Fact>
    Public Sub NoReceiverSavesTheNearEmptyReport()
        Environment.SetEnvironmentVariable("STUB_RECEIVER_PID", "none")
        Dim w As New Wizard()
        w.Press("Start")
        ' Without a receiver, the first prompt after Start goes straight to saving, and no steps
        ' are recorded.
        Assert.StartsWith("No presenter found", w.Press("Save the file"))
        w.Press("Close")
        Dim report = w.SavedReport()
        Assert.Contains("HID++ channel could not be opened", Notes(report))
        Assert.Contains("no Logitech HID++ receiver found at all", Notes(report))
        Assert.Empty(Items(report, "steps"))
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free port; the port is released again, so in the failure
        ' test nothing listens there.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    <Fact>
    Public Sub SendDeliversTheSavedReport()
        Dim url = "http://127.0.0.1:" & FreePort().ToString() & "/api/probe/presenter/"
        Environment.SetEnvironmentVariable("PROBE_UPLOAD_URL", url)
        Dim server As New HttpListener()
        server.Prefixes.Add(url)
        server.Start()
        ' The listener serves exactly one request and hands back its body, which must match the
        ' saved file byte for byte as text.
        Dim received = Task.Run(
            Function()
                Dim context = server.GetContext()
                Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                    Dim body = reader.ReadToEnd()
                    context.Response.Close()
                    Return body
                End Using
            End Function)
        Try
            Dim w As New Wizard()
            w.Press("Start")
            ' Six Skips cover the five steps and the buzz.
            For i = 1 To 6
                w.Press("Skip")
            Next
            ' The summary has to be showing before its text boxes are filled.
            w.WaitFor("This is everything")
            w.Fill("someone@example.org", "the light blinked")
            w.Press("Send")
            Dim finish = w.Press("Close")
            Assert.StartsWith("Sent. Thank you!", finish)
            Dim saved As String = Nothing
            Dim report = w.SavedReport(saved)
            Assert.Contains(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), finish)
            ' Result blocks until the server task has read the upload.
            Assert.Equal(saved, received.Result)
            Assert.Equal("someone@example.org", report("contact"))
            Assert.Equal("the light blinked", report("note"))
        Finally
            ' Closing the listener in Finally frees the port even when an assertion fails.
            server.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SendFailureStillSavesTheFile()
        ' Nothing listens on this port, so the send is refused, and the finish text must say so.
        Environment.SetEnvironmentVariable("PROBE_UPLOAD_URL", "http://127.0.0.1:" & FreePort().ToString() & "/api/probe/presenter")
        Dim w As New Wizard()
        w.Press("Start")
        For i = 1 To 6
            w.Press("Skip")
        Next
        w.Press("Send")
        Dim finish = w.Press("Close")
        Assert.StartsWith("Could not send it" & vbLf, finish)
        Assert.Contains("refused", finish, StringComparison.OrdinalIgnoreCase)
        Assert.Contains(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), finish)
        ' The report is still saved in full even though sending failed.
        Assert.NotEmpty(CType(w.SavedReport()("collections"), Object()))
    End Sub
End Class
