Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Watches the raw input of the known presenters' receivers. Start runs a message-only window
''' on a thread of its own that registers for the mouse and for the receivers' HID collections
''' (RIDEV_INPUTSINK, so input arrives without focus) and reads every WM_INPUT. The events are
''' raised on the synchronization context of the thread that called Start.
''' </summary>
Public NotInheritable Class SpotlightHook
    ''' <summary>
    ''' The two type codes match DeviceCollection.RawType; the keyboard (1) has no constant and
    ''' falls to the Case Else of EnumerateCollections.
    ''' </summary>
    Private Const RIM_TYPEMOUSE As Integer = 0
    Private Const RIM_TYPEHID As Integer = 2
    Private Const RIDI_DEVICENAME As UInteger = &H20000007UI
    Private Const RIDI_DEVICEINFO As UInteger = &H2000000BUI
    Private Const RID_INPUT As UInteger = &H10000003UI
    ''' <summary>
    ''' RIDEV_INPUTSINK delivers input while the process lacks focus, and Windows only accepts it
    ''' with a target window, which Register always supplies.
    ''' </summary>
    Private Const RIDEV_INPUTSINK As Integer = &H100
    Private Const WM_QUIT As Integer = &H12
    Private Const WM_INPUT As Integer = &HFF
    Private Const LOGITECH As Integer = &H46D
    ''' <summary>
    ''' Passing -3 as the parent makes CreateWindowExW build a message-only window: never shown, yet
    ''' it still gets posted messages and WM_INPUT.
    ''' </summary>
    Private Shared ReadOnly HWND_MESSAGE As New IntPtr(-3)

    ''' <summary>
    ''' Sequential layout mirrors the native struct, so Marshal.SizeOf at registration gives the
    ''' size RegisterRawInputDevices checks.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure RAWINPUTDEVICE
        Public UsagePage As UShort
        Public Usage As UShort
        Public Flags As Integer
        Public Target As IntPtr
    End Structure

    ''' <summary>
    ''' Filled by GetMessageW; Pump reads only message and lParam.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure MSG
        Public hwnd As IntPtr
        Public message As Integer
        Public wParam As IntPtr
        Public lParam As IntPtr
        Public time As Integer
        Public x As Integer
        Public y As Integer
        Public lPrivate As Integer
    End Structure

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetRawInputDeviceList(list As Byte(), ByRef count As UInteger, size As UInteger) As UInteger
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetRawInputDeviceInfoW(device As IntPtr, command As UInteger, data As Byte(), ByRef size As UInteger) As UInteger
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function RegisterRawInputDevices(devices As RAWINPUTDEVICE(), count As Integer, size As Integer) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetRawInputData(input As IntPtr, command As UInteger, data As Byte(), ByRef size As UInteger, headerSize As UInteger) As UInteger
    End Function

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function CreateWindowExW(exStyle As Integer, className As String, windowName As String, style As Integer,
        x As Integer, y As Integer, width As Integer, height As Integer, parent As IntPtr, menu As IntPtr, instance As IntPtr, param As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DestroyWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetMessageW(ByRef msg As MSG, hWnd As IntPtr, filterMin As Integer, filterMax As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DispatchMessageW(ByRef msg As MSG) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function PostMessageW(hWnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' _context is set by Start and used for every event; _window is created on the hook thread but
    ''' Stop posts to it from the caller's thread.
    ''' </summary>
    Private _context As SynchronizationContext
    Private _thread As Thread
    Private _window As IntPtr

    ''' <summary>Raise RawReport for the watched devices' reports.</summary>
    Public Property EnableDiagnostics As Boolean
    ''' <summary>Watch every device instead of the DeviceFilters only.</summary>
    Public Property DiagnoseAllDevices As Boolean
    ''' <summary>"VID_xxxx&amp;PID_xxxx" keys of the known presenters' receivers.</summary>
    Public ReadOnly Property DeviceFilters As New List(Of String) From {"VID_046D&PID_C53E"}

    ''' <summary>One HID report (report ID first) or the RAWMOUSE bytes of a watched device.</summary>
    Public Event RawReport As EventHandler(Of SpotlightRawReportEventArgs)
    ''' <summary>Raw input that could not be read.</summary>
    Public Event Failure(message As String)

    ''' <summary>Starts watching. Throws when the window or the registration fails.</summary>
    Public Sub Start()
        ' Without a current context the base SynchronizationContext is used, whose Post queues to
        ' the thread pool, so events then arrive on pool threads.
        _context = If(SynchronizationContext.Current, New SynchronizationContext())
        ' Start blocks until Register has finished on the hook thread, so a failure there is
        ' thrown to the caller; failure is written before ready.Set and read only after Wait.
        Dim ready As New ManualResetEventSlim()
        Dim failure As Exception = Nothing
        _thread = New Thread(
            Sub()
                Try
                    Register()
                Catch ex As Exception
                    failure = ex
                End Try
                ready.Set()
                ' The window must be pumped by the thread that created it, because WM_INPUT goes
                ' to that thread's queue.
                If failure Is Nothing Then Pump()
            End Sub) With {.IsBackground = True, .Name = "SpotlightHook"}
        _thread.Start()
        ready.Wait()
        If failure IsNot Nothing Then
            ' Clearing _thread makes a later Stop return at once.
            _thread = Nothing
            Throw New InvalidOperationException(failure.Message, failure)
        End If
    End Sub

    ''' <summary>Ends the message loop and waits for it. Harmless when not started.</summary>
    Public Sub [Stop]()
        If _thread Is Nothing Then Return
        ' WM_QUIT lands in the hook thread's queue and makes GetMessageW return 0; Join then waits
        ' until Pump has destroyed the window.
        PostMessageW(_window, WM_QUIT, IntPtr.Zero, IntPtr.Zero)
        _thread.Join()
        _thread = Nothing
    End Sub

    Private Sub Register()
        ' The built-in STATIC class saves registering a window class.
        _window = CreateWindowExW(0, "STATIC", "SpotlightHook", 0, 0, 0, 0, 0, HWND_MESSAGE, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
        If _window = IntPtr.Zero Then Throw New Win32Exception(Marshal.GetLastWin32Error())
        ' The mouse (page 1, usage 2) and the usage pairs of the watched HID collections.
        Dim pairs As New List(Of Integer) From {&H10002}
        ' All devices are listed so that Watched, not the Logitech filter, decides; a receiver
        ' exposes several collections with the same path key.
        For Each dc In EnumerateCollections(True)
            ' Page goes in the high 16 bits and usage in the low ones, so page 0xFF00 usage 2
            ' gives 0xFF000002; duplicates are dropped because registration is per usage pair, not
            ' per device.
            Dim pair = CInt(dc.UsagePage) << 16 Or dc.Usage
            If dc.RawType = RIM_TYPEHID AndAlso Watched(dc.Name) AndAlso Not pairs.Contains(pair) Then pairs.Add(pair)
        Next
        ' The And &HFFFF drops the sign bits that the arithmetic shift copies down from a page of
        ' 0x8000 or more, so 0xFF000002 unpacks back to 0xFF00 and 2.
        Dim rid = pairs.Select(Function(p) New RAWINPUTDEVICE With {
            .UsagePage = CUShort((p >> 16) And &HFFFF), .Usage = CUShort(p And &HFFFF), .Flags = RIDEV_INPUTSINK, .Target = _window}).ToArray()
        If Not RegisterRawInputDevices(rid, rid.Length, Marshal.SizeOf(GetType(RAWINPUTDEVICE))) Then
            ' The error is read before DestroyWindow can overwrite it.
            Dim [error] = Marshal.GetLastWin32Error()
            DestroyWindow(_window)
            Throw New Win32Exception([error])
        End If
    End Sub

    Private Sub Pump()
        Dim m As MSG
        ' GetMessageW returns 0 for WM_QUIT and -1 on error; the > 0 test ends the loop on both.
        While GetMessageW(m, IntPtr.Zero, 0, 0) > 0
            If m.message = WM_INPUT Then ReadInput(m.lParam)
            DispatchMessageW(m)
        End While
        DestroyWindow(_window)
    End Sub

    ''' <summary>
    ''' Case-insensitive substring match, so the key can sit anywhere in the device path; with
    ''' DiagnoseAllDevices set, every name passes.
    ''' </summary>
    Private Function Watched(deviceName As String) As Boolean
        Return DiagnoseAllDevices OrElse DeviceFilters.Exists(Function(k) deviceName.IndexOf(k, StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    Private Sub ReadInput(input As IntPtr)
        ' RAWINPUTHEADER is two DWORDs (type, size) then two pointers (device, wParam): 16 bytes
        ' in a 32-bit process, 24 in a 64-bit one, with the device handle always at offset 8.
        Dim headerSize = 8 + 2 * IntPtr.Size
        Dim size As UInteger = 0
        ' A call with no buffer only stores the needed size in size.
        GetRawInputData(input, RID_INPUT, Nothing, size, CUInt(headerSize))
        Dim data(CInt(size) - 1) As Byte
        ' The read must return exactly the size asked for; anything else, including -1, is
        ' reported through Failure on the caller's context.
        If GetRawInputData(input, RID_INPUT, data, size, CUInt(headerSize)) <> size Then
            Dim message = "raw input could not be read (error " & Marshal.GetLastWin32Error().ToString() & ")"
            _context.Post(Sub(state) RaiseEvent Failure(message), Nothing)
            Return
        End If
        ' Diagnostics off or not, the data has already been read above.
        If Not EnableDiagnostics Then Return
        Dim type = BitConverter.ToInt32(data, 0)
        Dim name = DeviceName(HandleAt(data, 8))
        If Not Watched(name) Then Return
        If type = RIM_TYPEHID Then
            ' RAWHID: dwSizeHid, dwCount, then dwCount reports of dwSizeHid bytes each.
            Dim reportSize = BitConverter.ToInt32(data, headerSize)
            ' Example in a 64-bit process: dwSizeHid 7 at offset 24, dwCount 1 at 28, and the one
            ' report at bytes 32 to 38.
            For i = 0 To BitConverter.ToInt32(data, headerSize + 4) - 1
                Dim report(reportSize - 1) As Byte
                Array.Copy(data, headerSize + 8 + i * reportSize, report, 0, reportSize)
                Raise(New SpotlightRawReportEventArgs(report, name, SpotlightReportType.Hid))
            Next
        ElseIf type = RIM_TYPEMOUSE Then
            ' Everything after the header is the RAWMOUSE part.
            Dim mouse(data.Length - headerSize - 1) As Byte
            Array.Copy(data, headerSize, mouse, 0, mouse.Length)
            Raise(New SpotlightRawReportEventArgs(mouse, name, SpotlightReportType.Mouse))
        End If
    End Sub

    Private Sub Raise(e As SpotlightRawReportEventArgs)
        ' Post is asynchronous, so the hook thread never waits on a handler.
        _context.Post(Sub(state) RaiseEvent RawReport(Me, e), Nothing)
    End Sub

    ''' <summary>
    ''' Every raw input device, or only Logitech's (vendor 0x046D) when allDevices is False.
    ''' Works before Start.
    ''' </summary>
    Public Function EnumerateCollections(allDevices As Boolean) As List(Of DeviceCollection)
        ' RAWINPUTDEVICELIST: a handle and a DWORD type, padded to two pointers.
        Dim entry = 2 * IntPtr.Size
        ' The first call with no buffer only returns the device count in count.
        Dim count As UInteger = 0
        GetRawInputDeviceList(Nothing, count, CUInt(entry))
        Dim list(CInt(count) * entry - 1) As Byte
        ' Returns -1 as UInteger.MaxValue on error, for instance when a device arrives between the
        ' two calls and the buffer is too small.
        count = GetRawInputDeviceList(list, count, CUInt(entry))
        If count = UInteger.MaxValue Then Throw New Win32Exception(Marshal.GetLastWin32Error())
        Dim result As New List(Of DeviceCollection)
        For i = 0 To CInt(count) - 1
            Dim device = HandleAt(list, i * entry)
            ' RID_DEVICE_INFO: cbSize, dwType, then the mouse, keyboard or HID part.
            Dim info(31) As Byte
            ' The API requires cbSize to hold the buffer's size before the call; 32 bytes covers
            ' the header and the largest part read here.
            info(0) = 32
            Dim infoSize As UInteger = 32
            GetRawInputDeviceInfoW(device, RIDI_DEVICEINFO, info, infoSize)
            Dim dc As New DeviceCollection With {.RawType = BitConverter.ToInt32(info, 4), .Name = DeviceName(device)}
            Select Case dc.RawType
                Case RIM_TYPEHID
                    ' The HID part holds vendor, product and version DWORDs at 8, 12 and 16, then
                    ' the usage page and usage as USHORTs at 20 and 22.
                    dc.VendorId = BitConverter.ToInt32(info, 8)
                    dc.ProductId = BitConverter.ToInt32(info, 12)
                    dc.Detail = "version 0x" & BitConverter.ToInt32(info, 16).ToString("X4")
                    dc.UsagePage = BitConverter.ToUInt16(info, 20)
                    dc.Usage = BitConverter.ToUInt16(info, 22)
                Case RIM_TYPEMOUSE
                    dc.UsagePage = 1
                    dc.Usage = 2
                    ' In the mouse part the button count is the DWORD at 12, after the id at 8.
                    dc.Detail = BitConverter.ToInt32(info, 12).ToString() & " buttons"
                Case Else
                    dc.UsagePage = 1
                    dc.Usage = 6
                    ' In the keyboard part the total key count is the sixth DWORD, at offset 28.
                    dc.Detail = BitConverter.ToInt32(info, 28).ToString() & " keys"
            End Select
            ' Mouse and keyboard info carry no vendor or product id, so they are parsed from the
            ' device path.
            If dc.RawType <> RIM_TYPEHID Then
                dc.VendorId = HexAfter(dc.Name, "VID_")
                dc.ProductId = HexAfter(dc.Name, "PID_")
            End If
            If allDevices OrElse dc.VendorId = LOGITECH Then result.Add(dc)
        Next
        Return result
    End Function

    ''' <summary>The four hex digits after key in a device path, 0 when absent.</summary>
    Private Shared Function HexAfter(path As String, key As String) As Integer
        ' For "VID_046D", Substring(i + 4, 4) gives "046D", which parses to 0x46D; the length test
        ' needs the four key characters plus four digits.
        Dim i = path.IndexOf(key, StringComparison.OrdinalIgnoreCase)
        Dim value As Integer
        If i < 0 OrElse path.Length < i + 8 OrElse
            Not Integer.TryParse(path.Substring(i + 4, 4), Globalization.NumberStyles.HexNumber, Nothing, value) Then Return 0
        Return value
    End Function

    Private Shared Function HandleAt(bytes As Byte(), offset As Integer) As IntPtr
        ' Handles are pointer-sized, so a 64-bit process reads eight bytes and a 32-bit one four.
        Return New IntPtr(If(IntPtr.Size = 8, BitConverter.ToInt64(bytes, offset), BitConverter.ToInt32(bytes, offset)))
    End Function

    Private Shared Function DeviceName(device As IntPtr) As String
        Dim chars As UInteger = 0
        ' The count is in UTF-16 characters including the terminator, hence two bytes each and the
        ' TrimEnd of the trailing null.
        GetRawInputDeviceInfoW(device, RIDI_DEVICENAME, Nothing, chars)
        Dim name(CInt(chars) * 2 - 1) As Byte
        If GetRawInputDeviceInfoW(device, RIDI_DEVICENAME, name, chars) = UInteger.MaxValue Then Return String.Empty
        Return Text.Encoding.Unicode.GetString(name).TrimEnd(ChrW(0))
    End Function
End Class
