Option Strict On
Option Explicit On

''' <summary>The raw input source of a report that SpotlightHook hands on.</summary>
Public Enum SpotlightReportType
    Hid
    Mouse
End Enum
