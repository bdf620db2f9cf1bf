Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' The probe's own HID++ channel: the receiver's vendor collections (usage page 0xFF00) opened
''' for writing. Short reports (ID 0x10, 7 bytes) go to usage 1, long ones (ID 0x11, 20 bytes)
''' to usage 2. The answers are not read here: they arrive through SpotlightHook's RawReport.
''' </summary>
Public NotInheritable Class HidPlusPlus
    Implements IDisposable

    Private Const SHORT_ID As Byte = &H10
    Private Const LONG_ID As Byte = &H11
    Private Const SHORT_LENGTH As Integer = 7
    Private Const LONG_LENGTH As Integer = 20
    ''' <summary>HID++ 2.0 requests go to the first paired device.</summary>
    Private Const DEVICE_INDEX As Byte = 1
    Private Const RECEIVER_INDEX As Byte = &HFF
    ''' <summary>Software id in the low nibble of byte 3, so answers read 0x0D, 0x1D.</summary>
    Private Const SOFTWARE_ID As Integer = &HD
    Private Const GENERIC_READ_WRITE As UInteger = &HC0000000UI
    Private Const FILE_SHARE_READ_WRITE As UInteger = 3
    Private Const OPEN_EXISTING As UInteger = 3
    Private Shared ReadOnly INVALID_HANDLE_VALUE As New IntPtr(-1)

    Private _short As IntPtr
    Private _long As IntPtr

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function CreateFileW(fileName As String, access As UInteger, share As UInteger, security As IntPtr,
        creation As UInteger, flags As UInteger, template As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function WriteFile(file As IntPtr, buffer As Byte(), length As Integer, ByRef written As Integer, overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(handle As IntPtr) As Boolean
    End Function

    ''' <summary>Which paths were opened, or why not.</summary>
    Public Event Diagnostic(message As String)

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _short <> IntPtr.Zero OrElse _long <> IntPtr.Zero
        End Get
    End Property

    ''' <summary>Opens the first Logitech short and long HID++ collections; True when one opened.</summary>
    Public Function Open(collections As IEnumerable(Of DeviceCollection)) As Boolean
        _short = OpenFirst(collections, 1US, "short")
        _long = OpenFirst(collections, 2US, "long")
        Return IsOpen
    End Function

    Private Function OpenFirst(collections As IEnumerable(Of DeviceCollection), usage As UShort, kind As String) As IntPtr
        Dim dc = collections.FirstOrDefault(Function(c) c.VendorId = &H46D AndAlso c.UsagePage = &HFF00US AndAlso c.Usage = usage)
        If dc Is Nothing Then
            RaiseEvent Diagnostic("HID++ " & kind & ": no collection")
            Return IntPtr.Zero
        End If
        Dim handle = CreateFileW(dc.Name, GENERIC_READ_WRITE, FILE_SHARE_READ_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        If handle = INVALID_HANDLE_VALUE Then
            RaiseEvent Diagnostic("HID++ " & kind & ": " & dc.Name & " could not be opened (error " & Marshal.GetLastWin32Error().ToString() & ")")
            Return IntPtr.Zero
        End If
        RaiseEvent Diagnostic("HID++ " & kind & ": opened " & dc.Name)
        Return handle
    End Function

    ''' <summary>HID++ 1.0 to the receiver: set register 0x00 to 00 09 00 (wireless and software-present notices).</summary>
    Public Sub InitReceiver()
        Send(New Byte() {SHORT_ID, RECEIVER_INDEX, &H80, 0, 0, 9, 0})
    End Sub

    ''' <summary>Root (index 0) function 0: the index of a feature id.</summary>
    Public Sub GetFeatureIndex(featureId As UShort, longReport As Boolean)
        Request(0, 0, longReport, CByte(featureId >> 8), CByte(featureId And &HFFUS))
    End Sub

    ''' <summary>Function 0 of a feature: FeatureSet's count, FirmwareInfo's entity count.</summary>
    Public Sub GetFeatureCount(featureIndex As Byte)
        Request(featureIndex, 0, False)
    End Sub

    ''' <summary>Function 1 of a feature with n: FeatureSet's row n, FirmwareInfo's entity n.</summary>
    Public Sub GetFeatureAt(featureIndex As Byte, n As Byte)
        Request(featureIndex, 1, False, n)
    End Sub

    ''' <summary>Function 1 of the haptic feature: buzz.</summary>
    Public Sub Vibrate(featureIndex As Byte, a As Byte, b As Byte)
        Request(featureIndex, 1, False, a, b)
    End Sub

    Private Sub Request(featureIndex As Byte, func As Integer, longReport As Boolean, ParamArray params As Byte())
        Dim report(If(longReport, LONG_LENGTH, SHORT_LENGTH) - 1) As Byte
        report(0) = If(longReport, LONG_ID, SHORT_ID)
        report(1) = DEVICE_INDEX
        report(2) = featureIndex
        report(3) = CByte(func << 4 Or SOFTWARE_ID)
        params.CopyTo(report, 4)
        Send(report)
    End Sub

    ''' <summary>Writes a report on the handle of its length; throws when the write fails.</summary>
    Private Sub Send(report As Byte())
        Dim written As Integer
        If Not WriteFile(If(report.Length = LONG_LENGTH, _long, _short), report, report.Length, written, IntPtr.Zero) Then
            Throw New Win32Exception(Marshal.GetLastWin32Error())
        End If
    End Sub

    ''' <summary>Two upper-case hex digits and a space per byte.</summary>
    Public Shared Function ToHex(data As Byte()) As String
        Dim sb As New Text.StringBuilder(data.Length * 3)
        For Each b In data
            sb.Append(b.ToString("X2")).Append(" "c)
        Next
        Return sb.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _short <> IntPtr.Zero Then CloseHandle(_short)
        If _long <> IntPtr.Zero Then CloseHandle(_long)
        _short = IntPtr.Zero
        _long = IntPtr.Zero
    End Sub
End Class
