Option Strict On
Option Explicit On

''' <summary>One raw input report of a watched device, as SpotlightHook raises it.</summary>
Public Class SpotlightRawReportEventArgs
    Inherits EventArgs

    ''' <summary>A HID report with its report ID first, or the RAWMOUSE bytes.</summary>
    Public ReadOnly Property Data As Byte()
    ''' <summary>The device path of the collection that sent the report.</summary>
    Public ReadOnly Property DeviceName As String
    Public ReadOnly Property ReportType As SpotlightReportType

    Public Sub New(data As Byte(), deviceName As String, reportType As SpotlightReportType)
        Me.Data = data
        Me.DeviceName = deviceName
        Me.ReportType = reportType
    End Sub

    ''' <summary>The data as "10 01 00 0D " (see HidPlusPlus.ToHex).</summary>
    Public Function ToHex() As String
        Return HidPlusPlus.ToHex(Data)
    End Function
End Class
