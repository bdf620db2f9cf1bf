Option Strict On
Option Explicit On

''' <summary>One raw input device (a HID top-level collection), as SpotlightHook lists it.</summary>
Public Class DeviceCollection
    Public Property UsagePage As UShort
    Public Property Usage As UShort
    ''' <summary>The raw input type: 0 mouse, 1 keyboard, 2 HID.</summary>
    Public Property RawType As Integer
    Public Property VendorId As Integer
    Public Property ProductId As Integer
    ''' <summary>A short human line, e.g. "version 0x0112" or "5 buttons".</summary>
    Public Property Detail As String
    ''' <summary>The device path.</summary>
    Public Property Name As String
End Class
