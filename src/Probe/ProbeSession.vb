Namespace Probe
    ''' <summary>
    ''' Runs the probe sequence against one connected presenter.
    ''' Opens the SpotlightHook and the own HID++ channel. Each step
    ''' records every incoming raw report with a timestamp relative to
    ''' the step start, so motion and button behaviour can be judged
    ''' afterwards.
    ''' </summary>
    Friend NotInheritable Class ProbeSession
        Implements IDisposable

        Private ReadOnly _report As ProbeReport
        Private ReadOnly _clock As New Stopwatch()
        Private _hook As SpotlightHook
        Private _hidpp As HidPlusPlus
        Private _current As ProbeStep
        Private _waitIdx As Byte
        Private _waitFunc As Byte
        Private _waiter As TaskCompletionSource(Of Byte())

        Public Event Captured(ByVal total As Integer)

        Public Sub New(ByVal report As ProbeReport)
            _report = report
        End Sub

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return _hidpp IsNot Nothing AndAlso _hidpp.IsOpen
            End Get
        End Property

        Public Function Start() As Boolean
            _hook = New SpotlightHook()
            _hook.EnableDiagnostics = True
            _hook.DiagnoseAllDevices = False
            AddHandler _hook.RawReport, AddressOf OnRawReport
            AddHandler _hook.Failure, AddressOf OnFailure
            ' Done before Start, so the hook starts with the extended filter set.
            ExtendFilterToVendorDevice()
            Try
                _hook.Start()
            Catch ex As Exception
                _report.AddNote("hook start failed: " & ex.Message)
                Return False
            End Try
            For Each dc In _hook.EnumerateCollections(True)
                _report.AddCollection(dc.UsagePage, dc.Usage, dc.RawType,
                    dc.VendorId, dc.ProductId, dc.Detail, dc.Name)
            Next
            _hidpp = New HidPlusPlus()
            AddHandler _hidpp.Diagnostic, Sub(m) _report.AddNote(m)
            ' Always the all-collections enumeration: the receiver's HID++
            ' path must be opened as a whole, not as the filtered subset.
            If Not _hidpp.Open(_hook.EnumerateCollections(True)) Then
                _report.AddNote("HID++ channel could not be opened")
                Return False
            End If
            _hidpp.InitReceiver()
            ' The clock is restarted again for every step, so event times are relative to their
            ' step's start.
            _clock.Restart()
            Return True
        End Function

        ''' <summary>
        ''' The hook filters strictly to its known Spotlight presenters.
        ''' An unknown Logitech presenter exposes its HID++ (receiver)
        ''' collections under its own VID/PID, so the filter set is
        ''' extended with those receivers' VID/PID - but only if no
        ''' receiver present is already in the filter.
        ''' </summary>
        Private Sub ExtendFilterToVendorDevice()
            Try
                ' All Logitech HID++ receivers present, grouped by VID/PID.
                Dim vendors As New List(Of String)()
                ' Is the measured setup already covered by the filter?
                ' Only if a receiver model that is present is in the filter.
                Dim coveredByFilter As Boolean = False
                For Each dc In _hook.EnumerateCollections(False)
                    If dc.UsagePage = &HFF00US Then
                        Dim vidPid = VidPidOf(dc.Name)
                        ' Names without a VID, or without a "&MI_" or "#" after it, give no key
                        ' and are ignored.
                        If vidPid.Length = 0 Then Continue For
                        If _hook.DeviceFilters.Contains(vidPid) Then
                            coveredByFilter = True
                        ElseIf Not vendors.Contains(vidPid) Then
                            vendors.Add(vidPid)
                        End If
                    End If
                Next
                ' When a receiver present is already in the filter, the others are only noted and
                ' the filter is left unchanged.
                If coveredByFilter Then
                    If vendors.Count > 0 Then
                        _report.AddNote("other Logitech HID++ receivers present (not measured): " &
                            String.Join(", ", vendors.ToArray()))
                    End If
                    Return
                End If
                ' Unknown presenter: extend the filter with every receiver
                ' VID/PID found.
                For Each vidPid In vendors
                    _hook.DeviceFilters.Add(vidPid)
                    _report.AddNote("unknown presenter - device filter extended " &
                        "with " & vidPid)
                Next
                If vendors.Count = 0 Then
                    _report.AddNote("no Logitech HID++ receiver found at all")
                End If
            Catch ex As Exception
                _report.AddNote("filter extension failed: " & ex.Message)
            End Try
        End Sub

        ' "VID_046D&PID_C548" of an arbitrary (possibly path-specific)
        ' device name.
        Private Shared Function VidPidOf(ByVal path As String) As String
            If String.IsNullOrEmpty(path) Then Return String.Empty
            ' Upper-cased, so the same device matches the filter whatever case its path uses.
            Dim u = path.ToUpperInvariant()
            Dim vid = u.IndexOf("VID_", StringComparison.Ordinal)
            If vid < 0 Then Return String.Empty
            ' "...HID#VID_046D&PID_C548&MI_02#..." gives "VID_046D&PID_C548". Without an interface
            ' part, the key ends at the next "#".
            Dim endIdx = u.IndexOf("&MI_", vid, StringComparison.Ordinal)
            If endIdx < 0 Then endIdx = u.IndexOf("#"c, vid)
            If endIdx < 0 Then Return String.Empty
            Return u.Substring(vid, endIdx - vid)
        End Function

        Public Sub BeginStep(ByVal name As String)
            _current = New ProbeStep(name)
            _report.Steps.Add(_current)
            _clock.Restart()
        End Sub

        Public Sub EndStep(Optional ByVal skipped As Boolean = False)
            If _current IsNot Nothing Then
                _current.Skipped = skipped
            End If
            ' After this, reports are no longer recorded until the next BeginStep.
            _current = Nothing
        End Sub

        Private Sub OnRawReport(ByVal sender As Object, ByVal e As SpotlightRawReportEventArgs)
            Dim data = e.Data
            ' A HID++ answer waited for by an ask of the current step.
            Dim waiter = _waiter
            ' The answer check runs before the step check, so an answer is still matched while no
            ' step is open.
            If waiter IsNot Nothing AndAlso data IsNot Nothing AndAlso
                data.Length >= 4 AndAlso
                data(2) = _waitIdx AndAlso data(3) = _waitFunc Then
                ' Cleared before completing, so a second report with the same bytes cannot
                ' complete this ask again.
                _waiter = Nothing
                waiter.TrySetResult(data)
            End If
            If _current Is Nothing Then Return
            _current.Events.Add(New ProbeEvent() With {
                .Ms = _clock.Elapsed.TotalMilliseconds,
                .Device = e.DeviceName,
                .Kind = If(e.ReportType = SpotlightReportType.Hid, "hid", "mouse"),
                .Hex = e.ToHex().Trim()})
            RaiseEvent Captured(_current.Events.Count)
        End Sub

        Private Sub OnFailure(ByVal message As String)
            _report.AddNote(message)
        End Sub

        ''' <summary>
        ''' Triggers a buzz with the LED/haptic module at the given feature
        ''' index. Best effort - a failure is recorded in the report.
        ''' </summary>
        Public Function Vibrate(ByVal hapticIndex As Integer) As Boolean
            ' Rejects 0 ("no module") and the negative 0x19B0 index from HapticIndexAsync.
            If hapticIndex <= 0 OrElse _hidpp Is Nothing Then Return False
            Try
                ' An index above 255 makes CByte throw; the Catch below records it as a failed
                ' vibrate.
                _hidpp.Vibrate(CByte(hapticIndex), 8, 255)
                Return True
            Catch ex As Exception
                _report.AddNote("vibrate failed: " & ex.Message)
                Return False
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Each part is closed in its own Try, so a failure closing the channel does not leave
            ' the hook running.
            Try
                If _hidpp IsNot Nothing Then _hidpp.Dispose()
            Catch
            End Try
            Try
                If _hook IsNot Nothing Then _hook.Stop()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Issues a HID++ ask and waits for the matching answer. While
        ''' waiting, ALL incoming events still land in the current step
        ''' through the raw-report handler - the answer waiting does not
        ''' obstruct the measurement.
        ''' </summary>
        Private Async Function AskAsync(ByVal send As Action, ByVal expectIdx As Byte,
            ByVal expectFunc As Byte, Optional ByVal timeoutMs As Integer = 600) As Task(Of Byte())
            Dim tcs = New TaskCompletionSource(Of Byte())()
            ' The match bytes are set before the waiter, so the handler never pairs a new waiter
            ' with the previous ask's bytes.
            _waitIdx = expectIdx
            _waitFunc = expectFunc
            ' Only one ask can wait at a time; a second AskAsync started before this one finishes
            ' replaces the waiter.
            _waiter = tcs
            Try
                send()
            Catch ex As Exception
                _waiter = Nothing
                _report.AddNote("send failed: " & ex.Message)
                Return Nothing
            End Try
            ' A timeout does not cancel the ask. An answer arriving later finds no waiter and is
            ' only recorded as a step event.
            Dim winner = Await Task.WhenAny(tcs.Task, Task.Delay(timeoutMs))
            ' Cleared on both paths, so a later report never completes an ask that has already
            ' returned.
            _waiter = Nothing
            If winner Is tcs.Task Then Return tcs.Task.Result
            Return Nothing
        End Function

        Private Async Function FeatureIndexAsync(ByVal code As UShort) As Task(Of Integer)
            Dim answer = Await AskAsync(
                Sub() _hidpp.GetFeatureIndex(code, False), 0, &HD)
            ' No answer and index 0 both come back as 0, which callers treat as "feature not
            ' present".
            If answer Is Nothing OrElse answer.Length < 5 Then Return 0
            Return answer(4)
        End Function

        ''' <summary>
        ''' Reads the device's feature map via HID++ - constant for one
        ''' model and firmware version, so it identifies the firmware
        ''' version precisely.
        ''' </summary>
        Public Async Function CollectFeaturesAsync() As Task
            ' Without FeatureSet the table cannot be listed, so the session stops here and leaves
            ' a note.
            Dim fsIdx = Await FeatureIndexAsync(&H1US)
            If fsIdx <= 0 Then
                _report.AddNote("FeatureSet (0x0001) not available - feature table unknown")
                Return
            End If
            Dim ans = Await AskAsync(
                Sub() _hidpp.GetFeatureCount(CByte(fsIdx)), CByte(fsIdx), &HD)
            If ans Is Nothing OrElse ans.Length < 5 Then
                _report.AddNote("FeatureSet: no answer to getCount")
                Return
            End If
            Dim count = CInt(ans(4))
            _report.AddNote("FeatureSet reports " & count.ToString() & " features")
            ' Rows start at 1. A count of 0 reads none, and since count is one byte, CByte(i)
            ' cannot overflow.
            For i As Integer = 1 To count
                Dim idx = CByte(i)
                Dim row = Await AskAsync(
                    Sub() _hidpp.GetFeatureAt(CByte(fsIdx), idx), CByte(fsIdx), &H1D)
                If row Is Nothing OrElse row.Length < 7 Then Continue For
                ' Bytes 4 and 5 form the code, high byte first: 0x1A and 0x00 give 0x1A00.
                Dim code = CInt(row(4)) << 8 Or CInt(row(5))
                _report.AddFeature(i, code, row(6))
            Next
        End Function

        ''' <summary>
        ''' Reads the firmware entries (feature 0x0003) via HID++ and
        ''' records up to eight answers raw.
        ''' </summary>
        Public Async Function CollectFirmwareAsync() As Task
            Dim fwIdx = Await FeatureIndexAsync(&H3US)
            If fwIdx <= 0 Then Return
            Dim ans = Await AskAsync(
                Sub() _hidpp.GetFeatureCount(CByte(fwIdx)), CByte(fwIdx), &HD)
            If ans Is Nothing OrElse ans.Length < 5 Then Return
            Dim count = CInt(ans(4))
            ' Entries start at 0 and at most eight are read; a count of 0 reads none.
            For e As Integer = 0 To Math.Min(count, 8) - 1
                Dim idx = CByte(e)
                Dim row = Await AskAsync(
                    Sub() _hidpp.GetFeatureAt(CByte(fwIdx), idx), CByte(fwIdx), &H1D)
                ' A row is recorded whatever its length; rows that time out are skipped.
                If row IsNot Nothing Then
                    _report.Devices.Add(New Dictionary(Of String, Object)() From {
                        {"entity", e},
                        {"raw", HidPlusPlus.ToHex(row).Trim()}})
                End If
            Next
        End Function

        ''' <summary>
        ''' The feature index of the LED/haptic module: 0x1A00 as a
        ''' positive index, the newer 0x19B0 as a negative one, 0 if
        ''' neither is present.
        ''' </summary>
        Public Async Function HapticIndexAsync() As Task(Of Integer)
            Dim idx = Await FeatureIndexAsync(&H1A00US)
            If idx > 0 Then
                _report.AddNote("haptics: 0x1A00 at index " & idx.ToString())
                Return idx
            End If
            Dim newer = Await FeatureIndexAsync(&H19B0US)
            If newer > 0 Then
                _report.AddNote("haptics: 0x19B0 at index " & newer.ToString() &
                    " (newer generation)")
                ' The index is negated so callers can tell the newer module apart. Vibrate accepts
                ' only positive indexes, so this one is not buzzed there.
                Return -newer
            End If
            _report.AddNote("haptics: neither 0x1A00 nor 0x19B0")
            Return 0
        End Function

    End Class
End Namespace
