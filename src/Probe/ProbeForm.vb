' Runs a one-window, step-by-step wizard that records what a presenter device sends, lets the user
' review the resulting JSON, saves it to the desktop and optionally posts it to an upload
' endpoint. Each screen is drawn by ShowStep, and the sequence pauses at each one on a
' TaskCompletionSource that the two buttons complete: the primary button answers 1 and the
' secondary answers 0. OnFormShown starts RunAsync once. RunAsync moves through device detection,
' the timed and untimed capture steps, the vibration check, the summary and a closing screen. A
' ProbeSession fills the shared ProbeReport during the steps, and the session is disposed when the
' form closes.
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading.Tasks
Imports System.Windows.Forms

Namespace Probe
    Friend NotInheritable Class ProbeForm
        Inherits Form

        ''' <summary>
        ''' Default upload endpoint; SendAsync uses the PROBE_UPLOAD_URL environment variable
        ''' instead when it is set.
        ''' </summary>
        Private Const UploadUrl As String = "https://presenter-probe.example/api/probe/presenter"

        ''' <summary>
        ''' Collects everything measured and typed; ProbeSession writes to it during capture, and
        ''' the form sets Vibrated, Contact and Note before serializing it.
        ''' </summary>
        Private ReadOnly _report As New ProbeReport()
        ''' <summary>
        ''' Created only after the user clicks Start, so it stays Nothing on the welcome screen and
        ''' the FormClosed handler checks for that.
        ''' </summary>
        Private _session As ProbeSession
        Private ReadOnly _title As New Label()
        Private ReadOnly _text As New Label()
        Private ReadOnly _counter As New Label()
        Private ReadOnly _detail As New TextBox()
        Private ReadOnly _contact As New TextBox()
        Private ReadOnly _contactLabel As New Label()
        Private ReadOnly _note As New TextBox()
        Private ReadOnly _noteLabel As New Label()
        Private ReadOnly _primary As New Button()
        Private ReadOnly _secondary As New Button()
        ''' <summary>
        ''' Pending answer for the screen currently awaiting a click; Nothing when no screen is
        ''' waiting, in which case clicks are ignored.
        ''' </summary>
        Private _answer As TaskCompletionSource(Of Integer)
        ''' <summary>
        ''' Value from HapticIndexAsync: a positive value is passed to Vibrate, zero skips vibration
        ''' silently, and a negative value shows an explanation instead.
        ''' </summary>
        Private _hapticIndex As Integer
        ''' <summary>
        ''' Holds either the full path of the saved file or, after a failed save, an error text;
        ''' either one is shown to the user in the final message.
        ''' </summary>
        Private _savedPath As String

        Public Sub New()
            Text = "EA Presenter Probe"
            FormBorderStyle = FormBorderStyle.FixedSingle
            MaximizeBox = False
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(620, 430)
            Font = New Font("Segoe UI", 9.75F)
            BackColor = Color.White
            TopMost = True
            ' A missing or unreadable icon resource is ignored so the window still opens with the
            ' default icon.
            Try
                Using iconStream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("MellaTec.ico")
                    If iconStream IsNot Nothing Then Icon = New Icon(iconStream)
                End Using
            Catch
            End Try

            _title.SetBounds(24, 20, 572, 30)
            _title.Font = New Font("Segoe UI Semibold", 14.0F, FontStyle.Bold)
            _text.SetBounds(24, 60, 572, 130)
            _text.Font = New Font("Segoe UI", 11.0F)
            _counter.SetBounds(24, 196, 572, 24)
            _counter.ForeColor = Color.FromArgb(110, 116, 128)

            ' The JSON preview occupies the same area as _text and _counter, so the code shows one
            ' group or the other and never both.
            _detail.SetBounds(24, 60, 572, 250)
            _detail.Multiline = True
            _detail.ReadOnly = True
            _detail.ScrollBars = ScrollBars.Vertical
            _detail.Font = New Font("Consolas", 8.5F)
            _detail.Visible = False

            _contactLabel.SetBounds(24, 318, 180, 20)
            _contactLabel.Text = Txt.T("E-mail (nepovinné):", "E-mail (optional):")
            _contactLabel.Visible = False
            _contact.SetBounds(200, 315, 250, 24)
            _contact.Visible = False

            _noteLabel.SetBounds(24, 348, 180, 20)
            _noteLabel.Text = Txt.T("Všimli jste si něčeho? (nepovinné)", "Anything odd? (optional):")
            _noteLabel.Visible = False
            _note.SetBounds(200, 345, 396, 24)
            _note.Visible = False

            _primary.SetBounds(456, 384, 140, 32)
            _secondary.SetBounds(300, 384, 140, 32)

            Controls.AddRange(New Control() {_title, _text, _counter, _detail,
                _contactLabel, _contact, _noteLabel, _note, _primary, _secondary})

            ' Primary answers 1 (Start, Next, Send, Yes…) and secondary answers 0 (Skip, No, Only
            ' save); every awaiting method interprets the result with this mapping.
            AddHandler _primary.Click, Sub() Answer(1)
            AddHandler _secondary.Click, Sub() Answer(0)
            ' The handler is detached on its first run, so the probe sequence starts only once
            ' even if Shown is raised again.
            AddHandler Me.Shown, AddressOf OnFormShown
            AddHandler Me.FormClosed, Sub() If _session IsNot Nothing Then _session.Dispose()
        End Sub

        ' ---------------- Save & send ---------------------------------------

        Private Sub SaveToDesktop()
            Try
                ' Produces names such as "MellaTec-PC01-<yyyyMMdd-HHmmss>.json". Two saves within
                ' the same second overwrite each other.
                Dim fileName As String = "MellaTec-" & SafeName(Environment.MachineName) & "-" & DateTime.Now.ToString("yyyyMMdd-HHmmss") & ".json"
                Dim desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                ' Assigned before writing, so a successful write leaves _savedPath as the real
                ' path, and any failure replaces it with the error text in the Catch.
                _savedPath = Path.Combine(desktop, fileName)
                ' UTF8Encoding(True) writes a byte-order mark at the start of the file.
                File.WriteAllText(_savedPath, _report.ToJson(), New UTF8Encoding(True))
            Catch ex As Exception
                _savedPath = "(could not be saved: " & ex.Message & ")"
            End Try
        End Sub

        ''' <summary>
        ''' Keeps only letters, digits and hyphens so the machine name is safe in a file name; for
        ''' example, "PC_01" becomes "PC01", and a null name or one with nothing left becomes "pc".
        ''' </summary>
        Private Shared Function SafeName(s As String) As String
            Dim sb As New StringBuilder()
            For Each c In If(s, "pc")
                If Char.IsLetterOrDigit(c) OrElse c = "-"c Then sb.Append(c)
            Next
            Return If(sb.Length = 0, "pc", sb.ToString())
        End Function

        ' ---------------- Step helpers --------------------------------------

        Private Sub ShowStep(title As String, text As String, primary As String, secondary As String)
            _title.Text = title
            If text IsNot Nothing Then
                _text.Text = text
                _text.Visible = Not _detail.Visible
            End If
            _primary.Text = If(primary, String.Empty)
            _primary.Visible = (primary IsNot Nothing)
            _primary.Enabled = (primary IsNot Nothing)
            _secondary.Text = If(secondary, String.Empty)
            _secondary.Visible = (secondary IsNot Nothing)
            _counter.Visible = Not _detail.Visible
        End Sub

        ''' <summary>
        ''' Receives capture counts from the session's Captured event and is reset to 0 at the start
        ''' of each step, which shows the waiting text until the first message arrives.
        ''' </summary>
        Private Sub SetCounter(n As Integer)
            _counter.Text = If(n = 0, Txt.T("čekám na zařízení…", "waiting for the device…"), n.ToString() & Txt.T(" zachycených zpráv", " messages captured"))
        End Sub

        ''' <summary>
        ''' Clears _answer before completing it, so a double click or a click on a screen that is
        ''' not waiting has no effect; TrySetResult also tolerates a task that has already
        ''' completed.
        ''' </summary>
        Private Sub Answer(value As Integer)
            Dim t = _answer
            _answer = Nothing
            If t IsNot Nothing Then t.TrySetResult(value)
        End Sub

        ''' <summary>
        ''' Must be called after the screen is drawn and before the user can click; each call
        ''' replaces any earlier pending source, whose task then never completes.
        ''' </summary>
        Private Function WaitAsync() As Task(Of Integer)
            Dim t As New TaskCompletionSource(Of Integer)()
            _answer = t
            Return t.Task
        End Function

        ' ---------------- The probe sequence --------------------------------

        Private Async Sub OnFormShown(sender As Object, e As EventArgs)
            RemoveHandler Me.Shown, AddressOf OnFormShown
            Dim failure As String = Nothing
            Try
                Await RunAsync()
            Catch ex As Exception
                failure = ex.Message
            End Try

            ' The Await cannot sit inside the Catch block, so the message is kept and handled here
            ' after the Try ends.
            If failure IsNot Nothing Then
                ShowStep(Txt.T("Něco se pokazilo", "Something went wrong"),
                         failure & vbCrLf & vbCrLf & Txt.T("Co se stihlo naměřit, se pořád dá uložit.",
                             "The measurement so far can still be saved."),
                         Txt.T("Uložit", "Save"), Nothing)
                Await WaitAsync()
                SaveToDesktop()
            End If
        End Sub

        Private Async Function RunAsync() As Task
            ShowStep(Txt.T("Logitech Spotlight — měření zařízení", "Logitech Spotlight — device probe"),
                     Txt.T("Tenhle nástroj zaznamená, co váš prezentér doopravdy posílá. Zabere to asi minutu." & vbCrLf & vbCrLf &
                           "Nic se neinstaluje a nic se v počítači nemění. Než se cokoli odešle, uvidíte celý výsledek." & vbCrLf & vbCrLf &
                           "Zapojte USB přijímač prezentéru a klikněte na Spustit.",
                           "This tool records what your presenter actually sends. It takes about a minute." & vbCrLf & vbCrLf &
                           "Nothing is installed and nothing is changed on this computer. You will see the whole result before anything is sent." & vbCrLf & vbCrLf &
                           "Plug in the presenter's USB receiver and click Start."),
                     Txt.T("Spustit", "Start"), Nothing)
            Await WaitAsync()

            ' The session writes into the shared _report, and its Captured event drives the live
            ' counter on each step.
            _session = New ProbeSession(_report)
            AddHandler _session.Captured, AddressOf SetCounter

            ' When no receiver is found, the report is still saved so that the absence itself is
            ' recorded, and the run ends at the closing screen.
            If Not _session.Start() Then
                ShowStep(Txt.T("Prezentér se nenašel", "No presenter found"),
                         Txt.T("Přijímač Logitech se nenašel, takže není co měřit." & vbCrLf & vbCrLf &
                               "Zapojte přijímač a spusťte nástroj znovu. Jestli zapojený je a tohle se ukazuje i tak, pošlete nám soubor prosím stejně — i to je pro nás informace.",
                               "The Logitech receiver was not found, so there is nothing to measure." & vbCrLf & vbCrLf &
                               "Plug the receiver in and start the tool again. If it is plugged in and this still shows, please send the file anyway — that itself is useful to us."),
                         "Save the file", Nothing)
                Await WaitAsync()
                SaveToDesktop()
                Await FinishAsync()
                Return
            End If

            ' Both buttons are hidden here because the queries run without user input.
            ShowStep(Txt.T("Čtu zařízení", "Reading the device"), Txt.T("Ptám se prezentéru, co umí…", "Asking the presenter what it can do…"), Nothing, Nothing)
            Await _session.CollectFeaturesAsync()
            Await _session.CollectFirmwareAsync()
            ' Must run before VibrateStepAsync, which uses the stored index to decide whether
            ' vibration can be tried.
            _hapticIndex = Await _session.HapticIndexAsync()

            ' The last argument is the countdown in seconds; 0 makes the step wait for Next or
            ' Skip instead.
            Await StepAsync(Txt.T("1 z 5 — nedělejte nic", "1 of 5 — do nothing"),
                            Txt.T("Tři vteřiny se prezentéru nedotýkejte." & vbCrLf & vbCrLf &
                                  "Tohle je klidová hladina. Bez ní se nedá poznat, co je odezva na váš stisk a co posílá zařízení samo od sebe.",
                                  "Please do not touch the presenter for three seconds." & vbCrLf & vbCrLf &
                                  "This is the quiet baseline. Without it we cannot tell what is an answer to your press and what the device sends on its own."),
                            "quiet", 3)
            Await StepAsync(Txt.T("2 z 5 — jedno krátké stisknutí", "2 of 5 — one short press"),
                            Txt.T("Jednou krátce stiskněte tlačítko pointeru a pusťte." & vbCrLf & vbCrLf &
                                  "Pak klikněte na Další.",
                                  "Press the pointer button once, briefly, and let go." & vbCrLf & vbCrLf &
                                  "Then click Next."),
                            "short-press", 0)
            Await StepAsync(Txt.T("3 z 5 — držte a nehýbejte", "3 of 5 — hold still"),
                            Txt.T("Držte tlačítko pointeru a prezentérem nehýbejte." & vbCrLf & vbCrLf &
                                  "Držte, dokud odpočet nedoběhne.",
                                  "Hold the pointer button down and keep the presenter still." & vbCrLf & vbCrLf &
                                  "Keep holding until the countdown ends."),
                            "hold-still", 3)
            Await StepAsync(Txt.T("4 z 5 — držte a kružte", "4 of 5 — hold and draw a circle"),
                            Txt.T("Držte tlačítko pointeru a veďte prezentér ve velkém pomalém kruhu." & vbCrLf & vbCrLf &
                                  "Držte, dokud odpočet nedoběhne.",
                                  "Hold the pointer button and move the presenter in a big slow circle." & vbCrLf & vbCrLf &
                                  "Keep holding until the countdown ends."),
                            "hold-move", 5)
            Await StepAsync(Txt.T("5 z 5 — pusťte", "5 of 5 — let go"),
                            Txt.T("Pusťte tlačítko pointeru a klikněte na Další.",
                                  "Let go of the pointer button, then click Next."),
                            "release", 0)

            ' Closing the window while any of these screens is waiting leaves the awaiting method
            ' pending forever; only the FormClosed handler runs after that.
            Await VibrateStepAsync()
            Await SummaryAsync()
        End Function

        ''' <summary>
        ''' Marks the capture window on the session with BeginStep and EndStep. EndStep receives
        ''' True only when the user clicks Skip; it receives False when the countdown runs out or
        ''' Next is clicked.
        ''' </summary>
        Private Async Function StepAsync(title As String, text As String, name As String, seconds As Integer) As Task
            ' A timed step gets no Next button; the lines below reuse the primary button as a
            ' disabled countdown label.
            ShowStep(title, text, If(seconds > 0, Nothing, Txt.T("Další", "Next")), Txt.T("Přeskočit", "Skip"))
            _session.BeginStep(name)
            SetCounter(0)

            If seconds > 0 Then
                ' The wait is registered before the countdown so that Skip, the only enabled
                ' button, can end the step early.
                Dim answered = WaitAsync()
                _primary.Visible = True
                _primary.Enabled = False
                Dim t = seconds
                ' With seconds = 3 the button shows "3 s", "2 s" and "1 s", each for one second,
                ' then the loop exits and the step ends as not skipped about three seconds after
                ' it began.
                While t >= 1
                    _primary.Text = t.ToString() & " s"
                    ' WhenAny returns whichever finishes first; a Skip click wins over the
                    ' one-second delay and ends the step at once.
                    Dim winner = Await Task.WhenAny(answered, Task.Delay(1000))
                    If winner Is answered Then
                        _session.EndStep(True)
                        Exit Function
                    End If
                    t -= 1
                End While
                _session.EndStep(False)
            Else
                ' Untimed step: Next (1) ends it as not skipped, and Skip (0) ends it as skipped.
                Dim value = Await WaitAsync()
                _session.EndStep(value = 0)
            End If
        End Function

        Private Async Function VibrateStepAsync() As Task
            ' Values of zero or below mean no vibration attempt, and the report records "n-a";
            ' only a negative index also explains this to the user.
            If _hapticIndex <= 0 Then
                _report.Vibrated = "n-a"
                If _hapticIndex < 0 Then
                    ShowStep(Txt.T("Vibrace", "Vibration"),
                             Txt.T("Váš prezentér má novější haptiku, kterou zatím neumíme ovládat — takové zařízení jsme nikdy neměli v ruce." & vbCrLf & vbCrLf &
                                   "Přesně kvůli tomuhle tenhle nástroj vznikl. Klikněte na Další.",
                                   "Your presenter has the newer haptic feature, which we cannot drive yet — we have never had such a device in hand." & vbCrLf & vbCrLf &
                                   "That is exactly the kind of thing this probe is for. Click Next."),
                             Txt.T("Další", "Next"), Nothing)
                    Await WaitAsync()
                End If
                Exit Function
            End If

            ShowStep(Txt.T("Vibrace — vezměte prezentér do ruky", "Vibration — hold the presenter"),
                     Txt.T("Vezměte prezentér do ruky a klikněte na Zavibrovat." & vbCrLf & vbCrLf &
                           "Zkusíme ho rozvibrovat.",
                           "Hold the presenter in your hand and click Buzz." & vbCrLf & vbCrLf &
                           "We will try to make it vibrate."),
                     Txt.T("Zavibrovat", "Buzz"), Txt.T("Přeskočit", "Skip"))
            ' Skipping the buzz records "unknown" rather than "no", because nothing was tried.
            If Await WaitAsync() = 0 Then
                _report.Vibrated = "unknown"
                Exit Function
            End If

            ' The buzz is wrapped in its own capture step so the device's reply to the vibrate
            ' command is recorded; the 900 ms delay gives that reply time to arrive.
            _session.BeginStep("vibrate")
            _session.Vibrate(_hapticIndex)
            Await Task.Delay(900)
            _session.EndStep(False)

            ShowStep(Txt.T("Ucítili jste to?", "Did you feel it?"),
                     Txt.T("Zavibroval prezentér?" & vbCrLf & vbCrLf &
                           "Jestli jste ho zrovna nedrželi, zavřete okno křížkem — nepočítáme to ani tak, ani tak.",
                           "Did the presenter vibrate?" & vbCrLf & vbCrLf &
                           "If you were not holding it, close this window — we will not count it either way."),
                     Txt.T("Ano", "Yes"), Txt.T("Ne", "No"))
            ' Yes records "yes" and No records "no"; closing the window here leaves Vibrated
            ' without a value from this step.
            Dim felt = Await WaitAsync()
            _report.Vibrated = If(felt = 1, "yes", "no")
        End Function

        Private Async Function SummaryAsync() As Task
            ' Cleared before the preview is built, so the JSON shown first holds no contact; the
            ' typed contact and note are added only after the user makes a choice.
            _report.Contact = String.Empty
            _text.Visible = False
            _counter.Visible = False
            _detail.Visible = True
            _contact.Visible = True
            _contactLabel.Visible = True
            _note.Visible = True
            _noteLabel.Visible = True
            ' The preview shows the report exactly as ToJson renders it at this point; it is
            ' rebuilt below once the contact and note are added.
            _detail.Text = _report.ToJson()

            ' A Nothing text leaves the hidden _text untouched, so only the JSON preview, the two
            ' input boxes and the buttons are visible.
            ShowStep(Txt.T("Tohle je všechno, co bychom odeslali", "This is everything we would send"),
                     Nothing, Txt.T("Odeslat", "Send"), Txt.T("Jen uložit soubor", "Only save the file"))
            Dim choice = Await WaitAsync()
            _report.Contact = _contact.Text.Trim()
            _report.Note = _note.Text.Trim()
            _detail.Text = _report.ToJson()
            ' The file is saved whatever the choice, so a copy exists even if sending fails; the
            ' final screens rely on _savedPath from this save.
            SaveToDesktop()
            If choice = 1 Then
                ' SendAsync returns Nothing on success or an error message, which becomes the body
                ' of the failure screen.
                Dim failure = Await SendAsync()
                If failure Is Nothing Then
                    Await FinishAsync(Txt.T("Odesláno. Děkujeme!", "Sent. Thank you!"),
                                      Txt.T("Výsledek k nám dorazil. Kopie zůstala na ploše:",
                                            "The result reached us. A copy stayed on your desktop:") & vbCrLf & _savedPath & vbCrLf & vbCrLf &
                                      Txt.T("Můžete ji smazat.", "You can delete it."))
                Else
                    Await FinishAsync(Txt.T("Odeslat se to nepovedlo", "Could not send it"),
                                      failure & vbCrLf & vbCrLf &
                                      Txt.T("Soubor je na ploše — pošlete ho prosím na support@presenter-probe.example:",
                                            "The file is on your desktop - please e-mail it to support@presenter-probe.example:") & vbCrLf & _savedPath)
                End If
            Else
                Await FinishAsync(Txt.T("Uloženo", "Saved"),
                                  Txt.T("Soubor je na ploše. Pošlete ho prosím na support@presenter-probe.example:",
                                        "The file is on your desktop. Please e-mail it to support@presenter-probe.example:") & vbCrLf & _savedPath)
            End If
        End Function

        ''' <summary>
        ''' Switches back from the summary layout to plain text, waits for Close and closes the
        ''' form; the optional title and text default to a generic thank-you.
        ''' </summary>
        Private Async Function FinishAsync(Optional title As String = Nothing, Optional text As String = Nothing) As Task
            If title Is Nothing Then title = Txt.T("Hotovo", "Done")
            If text Is Nothing Then text = Txt.T("Děkujeme.", "Thank you.")
            _detail.Visible = False
            _contact.Visible = False
            _contactLabel.Visible = False
            _note.Visible = False
            _noteLabel.Visible = False
            _text.Visible = True
            ShowStep(title, text, Txt.T("Zavřít", "Close"), Nothing)
            Await WaitAsync()
            Close()
        End Function

        ''' <summary>
        ''' Serializes on the UI thread, then does the blocking HTTP work on a thread-pool thread so
        ''' the window stays responsive. Every failure comes back as a message string instead of an
        ''' exception.
        ''' </summary>
        Private Async Function SendAsync() As Task(Of String)
            Dim json As String = _report.ToJson()
            Return Await Task.Run(Function() As String
                                      Try
                                          Try
                                              ' Adds TLS 1.2 to the enabled protocols without
                                              ' removing any already set; if setting the property
                                              ' throws, that is ignored and the request goes on
                                              ' with the current settings.
                                              ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
                                          Catch
                                          End Try
                                          Dim req As HttpWebRequest = CType(WebRequest.Create(If(Environment.GetEnvironmentVariable("PROBE_UPLOAD_URL"), UploadUrl)), HttpWebRequest)
                                          req.Method = "POST"
                                          req.ContentType = "application/json"
                                          req.UserAgent = "MellaTec/" & ProbeReport.ProbeVersion()
                                          ' Twenty-second timeout on the request; a timeout
                                          ' surfaces as an exception and is returned as its
                                          ' message.
                                          req.Timeout = 20000
                                          Dim body() As Byte = Encoding.UTF8.GetBytes(json)
                                          req.ContentLength = body.Length
                                          Using s As Stream = req.GetRequestStream()
                                              s.Write(body, 0, body.Length)
                                          End Using
                                          Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                                              ' Error statuses usually cause GetResponse to throw,
                                              ' so this check covers any 4xx or 5xx response that
                                              ' arrives without an exception.
                                              If CInt(resp.StatusCode) >= 400 Then Return "Server answered " & CInt(resp.StatusCode).ToString()
                                          End Using
                                          ' Nothing signals success to SummaryAsync.
                                          Return Nothing
                                      Catch ex As Exception
                                          Return ex.Message
                                      End Try
                                  End Function)
        End Function

    End Class
End Namespace
